#!/usr/bin/env bash
# Stand-in for the SQL Server that holds IXVERA_Prod and IXVERA_Cust: installs MariaDB from Debian's
# packages if it is missing, starts it if it is not running, creates the login the connection
# strings use (galdalio/galdalio) and loads src/Schema.sql and stubs/Sample.sql.
set -euo pipefail
cd "$(dirname "$0")/.."
if ! command -v mariadbd >/dev/null; then
    apt-get update -qq
    DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mariadb-server >/dev/null
fi
mariadb-admin ping --silent 2>/dev/null || service mariadb start
mariadb <<'SQL'
CREATE USER IF NOT EXISTS 'galdalio'@'localhost' IDENTIFIED BY 'galdalio';
CREATE USER IF NOT EXISTS 'galdalio'@'127.0.0.1' IDENTIFIED BY 'galdalio';
GRANT ALL ON *.* TO 'galdalio'@'localhost';
GRANT ALL ON *.* TO 'galdalio'@'127.0.0.1';
SQL
cat src/Schema.sql stubs/Sample.sql | mariadb
