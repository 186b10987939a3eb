#!/usr/bin/env bash
# Runs the example program with the error codes given, from the current directory.
source "$(dirname "$0")/db.sh"
dotnet build "$root/example" -v q -nologo -clp:ErrorsOnly
mono "$root/example/bin/Debug/net48/Example.exe" "$@"
