#!/usr/bin/env bash
# Starts MariaDB on 127.0.0.1 if it is not running, and creates the database pts (user pts,
# password pts) with its schema and starting data when it does not exist yet.
# DB_NAME=<name> creates another database the same way (the tests use pts_test).
set -euo pipefail
cd "$(dirname "$0")/.."
DB_NAME="${DB_NAME:-pts}"
if ! mysqladmin ping >/dev/null 2>&1; then
  mkdir -p /run/mysqld && chown mysql:mysql /run/mysqld
  (mysqld_safe --user=mysql --bind-address=127.0.0.1 >/tmp/pts-mysqld.log 2>&1 &)
  for i in $(seq 1 60); do mysqladmin ping >/dev/null 2>&1 && break; sleep 1; done
fi
mysql -e "CREATE USER IF NOT EXISTS 'pts'@'localhost' IDENTIFIED BY 'pts'; CREATE USER IF NOT EXISTS 'pts'@'127.0.0.1' IDENTIFIED BY 'pts';
          GRANT ALL ON \`pts%\`.* TO 'pts'@'localhost'; GRANT ALL ON \`pts%\`.* TO 'pts'@'127.0.0.1';"
if [ -z "$(mysql -N -e "SHOW DATABASES LIKE '$DB_NAME'")" ] || [ "${DB_RESET:-0}" = 1 ]; then
  mysql -e "DROP DATABASE IF EXISTS \`$DB_NAME\`; CREATE DATABASE \`$DB_NAME\` CHARACTER SET utf8mb4;"
  mysql "$DB_NAME" < db/schema.sql
  mysql "$DB_NAME" < db/seed.sql
fi
