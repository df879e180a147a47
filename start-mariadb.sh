#!/usr/bin/env bash
# Installs MariaDB from Debian's packages when it is missing, starts it on 127.0.0.1 when none
# answers, and creates the database, its user and the tables that the library and the stubs use.
set -eu
cd "$(dirname "$0")"
if ! command -v mariadbd >/dev/null; then
  apt-get update
  DEBIAN_FRONTEND=noninteractive apt-get install -y mariadb-server
fi
if ! mariadb-admin ping --silent >/dev/null 2>&1; then
  mkdir -p /run/mysqld && chown mysql:mysql /run/mysqld
  (mariadbd-safe --bind-address=127.0.0.1 --port=3306 >/dev/null 2>&1 &)
  for i in $(seq 60); do mariadb-admin ping --silent >/dev/null 2>&1 && break; sleep 1; done
fi
mariadb -e "CREATE DATABASE IF NOT EXISTS posdb;
  CREATE USER IF NOT EXISTS 'posuser'@'localhost' IDENTIFIED BY 'pospass';
  CREATE USER IF NOT EXISTS 'posuser'@'127.0.0.1' IDENTIFIED BY 'pospass';
  GRANT ALL ON posdb.* TO 'posuser'@'localhost';
  GRANT ALL ON posdb.* TO 'posuser'@'127.0.0.1';"
cat src/schema.sql stubs/websale.sql | mariadb posdb
