#!/usr/bin/env bash
# Builds the library and runs its tests against this machine's MariaDB.
source "$(dirname "$0")/db.sh"
dotnet test "$root/tests"
