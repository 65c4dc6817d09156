#!/bin/bash
# Starts MariaDB (when it is not running) and creates the database erp and its user, then loads db/.
set -e
cd "$(dirname "$0")/.."
if ! mysqladmin ping --silent 2>/dev/null; then
  mkdir -p /run/mysqld && chown mysql /run/mysqld
  (mysqld_safe --user=mysql > /tmp/mysqld.log 2>&1 &)
  for i in $(seq 1 60); do mysqladmin ping --silent 2>/dev/null && break; sleep 1; done
fi
mysql -uroot <<SQL
DROP DATABASE IF EXISTS erp;
CREATE DATABASE erp CHARACTER SET utf8mb4;
CREATE USER IF NOT EXISTS 'erp'@'127.0.0.1' IDENTIFIED BY 'erp';
CREATE USER IF NOT EXISTS 'erp'@'localhost' IDENTIFIED BY 'erp';
GRANT ALL ON erp.* TO 'erp'@'127.0.0.1';
GRANT ALL ON erp.* TO 'erp'@'localhost';
SQL
mysql -uroot erp < db/schema.sql
mysql -uroot erp < db/datos.sql
