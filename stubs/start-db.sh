#!/usr/bin/env bash
# Stand-in for the Oracle server: installs Mono and MariaDB from Debian's packages where they are
# missing, starts MariaDB on loopback, creates the database urtz and its user urtz, and loads the
# schema (db/schema.sql) and the data dictionary view (stubs/user_tab_columns.sql) in SQL_MODE=ORACLE.
# The programs reach it through the connection string in URTZ_DB (default below).
set -euo pipefail
cd "$(dirname "$0")/.."
need=()
command -v mono >/dev/null || need+=(mono-devel)
command -v mariadbd >/dev/null || need+=(mariadb-server mariadb-client)
if [ ${#need[@]} -gt 0 ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq "${need[@]}" >/dev/null
fi
if ! mariadb-admin ping --silent >/dev/null 2>&1; then
  mkdir -p /run/mysqld && chown mysql:mysql /run/mysqld
  (mariadbd --user=mysql --bind-address=127.0.0.1 >/tmp/urtz-mariadb.log 2>&1 &)
  for _ in $(seq 60); do mariadb-admin ping --silent >/dev/null 2>&1 && break; sleep 1; done
fi
mariadb -uroot <<'SQL'
DROP DATABASE IF EXISTS urtz;
CREATE DATABASE urtz CHARACTER SET utf8mb4;
CREATE USER IF NOT EXISTS 'urtz'@'localhost' IDENTIFIED BY 'urtz';
CREATE USER IF NOT EXISTS 'urtz'@'127.0.0.1' IDENTIFIED BY 'urtz';
GRANT ALL ON urtz.* TO 'urtz'@'localhost';
GRANT ALL ON urtz.* TO 'urtz'@'127.0.0.1';
SQL
for f in db/schema.sql stubs/user_tab_columns.sql; do
  mariadb -uroot --init-command="SET sql_mode = 'ORACLE'" urtz < "$f"
done
echo "MariaDB (Oracle stand-in) ready: Server=127.0.0.1;Port=3306;Database=urtz;User ID=urtz;Password=urtz"
