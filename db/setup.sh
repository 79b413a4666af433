#!/bin/sh
# Creates the database `clinic` and its user `clinic` when missing, then loads db/schema.sql.
# Run as root on the MariaDB machine (root signs in through the unix socket).
set -e
mysql -u root <<SQL
CREATE DATABASE IF NOT EXISTS clinic CHARACTER SET utf8mb4;
CREATE USER IF NOT EXISTS 'clinic'@'localhost' IDENTIFIED BY 'clinic';
GRANT ALL PRIVILEGES ON clinic.* TO 'clinic'@'localhost';
SQL
mysql -u root clinic < "$(dirname "$0")/schema.sql"
