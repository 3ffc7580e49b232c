#!/usr/bin/env bash
# Starts MariaDB on 127.0.0.1:3306 (if it is not running) with the database and user the tests use.
set -e
if ! mysqladmin ping --silent 2>/dev/null; then
  mkdir -p /run/mysqld && chown mysql:mysql /run/mysqld 2>/dev/null || true
  (mysqld_safe --bind-address=127.0.0.1 >/dev/null 2>&1 &)
  for i in $(seq 1 60); do mysqladmin ping --silent 2>/dev/null && break; sleep 1; done
fi
mysql -uroot <<'SQL'
CREATE DATABASE IF NOT EXISTS xpe_test;
CREATE USER IF NOT EXISTS 'xpe'@'127.0.0.1' IDENTIFIED BY 'xpe';
CREATE USER IF NOT EXISTS 'xpe'@'localhost' IDENTIFIED BY 'xpe';
GRANT ALL ON *.* TO 'xpe'@'127.0.0.1';
GRANT ALL ON *.* TO 'xpe'@'localhost';
FLUSH PRIVILEGES;
SQL
