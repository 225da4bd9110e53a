#!/usr/bin/env bash
# Installs (if missing) and starts the local MariaDB server with its ODBC driver, then creates the
# report database, its user and its tables. Safe to run again. Run as root.
set -e
cd "$(dirname "$0")/.."
# The same names as the default connection string in db/ReportsConnection.vb.
DB_NAME=reports DB_USER=reports DB_PASSWORD=reports

missing=""
for pkg in mariadb-server odbc-mariadb unixodbc; do
    dpkg -s "$pkg" >/dev/null 2>&1 || missing="$missing $pkg"
done
if [ -n "$missing" ]; then
    apt-get update
    DEBIAN_FRONTEND=noninteractive apt-get install -y $missing
fi

# The module names some tables in two cases, so the server must fold table names.
if mysqladmin ping >/dev/null 2>&1 && [ "$(mysql -N -e 'select @@lower_case_table_names')" != 1 ]; then
    mysqladmin shutdown
fi
if ! mysqladmin ping >/dev/null 2>&1; then
    mkdir -p /run/mysqld && chown mysql:mysql /run/mysqld
    mysqld_safe --lower-case-table-names=1 >/tmp/mariadb-start.log 2>&1 &
    for i in $(seq 60); do
        mysqladmin ping >/dev/null 2>&1 && break
        sleep 1
    done
    mysqladmin ping >/dev/null
fi

mysql <<SQL
CREATE DATABASE IF NOT EXISTS \`$DB_NAME\` CHARACTER SET utf8mb4;
CREATE USER IF NOT EXISTS '$DB_USER'@'%' IDENTIFIED BY '$DB_PASSWORD';
GRANT ALL ON \`$DB_NAME\`.* TO '$DB_USER'@'%';
SQL
mysql "$DB_NAME" < src/schema.sql
echo "MariaDB is up; database $DB_NAME is ready."
