# Sourced by test.sh and example.sh, as root: installs Mono and MariaDB where missing, starts MariaDB,
# creates the database and its user, loads the schema and the tests' rows, and exports the settings
# that the tests and the example read.
set -e
root=$(cd "$(dirname "${BASH_SOURCE[0]}")/.." && pwd)

dpkg -s mono-devel mariadb-server >/dev/null 2>&1 || { apt-get update && apt-get install -y mono-devel mariadb-server; }
mysqladmin ping >/dev/null 2>&1 || service mariadb start

mariadb -e "CREATE DATABASE IF NOT EXISTS seldanix;
            CREATE USER IF NOT EXISTS 'seldanix'@'localhost' IDENTIFIED BY 'seldanix';
            GRANT ALL ON seldanix.* TO 'seldanix'@'localhost';"
mariadb seldanix < "$root/src/Schema.sql"
mariadb seldanix < "$root/tests/TestData.sql"

# The one setting for the connection; it points at this machine's MariaDB.
export SELDANIX_DB="Server=localhost;Database=seldanix;User ID=seldanix;Password=seldanix"
# _Error writes its log paths with backslashes; Mono maps them with this.
export MONO_IOMAP=all
