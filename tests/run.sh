#!/bin/sh
# Installs the Debian packages that the tests need when they are missing, starts MariaDB on
# 127.0.0.1 when it is not running, creates the test database and its user, then builds
# the library, its tests and the example, and runs every test.
set -e
cd "$(dirname "$0")/.."
SUDO=; [ "$(id -u)" = 0 ] || SUDO=sudo
PACKAGES="unixodbc libsqliteodbc odbc-mariadb mariadb-server"
if ! dpkg -s $PACKAGES >/dev/null 2>&1; then
  $SUDO apt-get update
  $SUDO env DEBIAN_FRONTEND=noninteractive apt-get install -y $PACKAGES
fi
$SUDO mariadb-admin ping >/dev/null 2>&1 || $SUDO service mariadb start
for i in $(seq 60); do $SUDO mariadb-admin ping >/dev/null 2>&1 && break; sleep 1; done
DB=${GENERICADAPTER_DB_NAME:-genericadapter}
DB_USER=${GENERICADAPTER_DB_USER:-genericadapter}
DB_PASSWORD=${GENERICADAPTER_DB_PASSWORD:-genericadapter}
$SUDO mariadb -e "CREATE DATABASE IF NOT EXISTS \`$DB\`;
  CREATE USER IF NOT EXISTS '$DB_USER'@'%' IDENTIFIED BY '$DB_PASSWORD';
  GRANT ALL ON \`$DB\`.* TO '$DB_USER'@'%';"
dotnet build example
dotnet test tests
