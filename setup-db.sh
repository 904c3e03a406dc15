#!/usr/bin/env bash
# Installs MariaDB where it is missing, starts it, and makes the reports' database anew:
# database posreport, user pos (password pos) on localhost, and the schema in src/schema.sql.
set -euo pipefail
cd "$(dirname "$0")"
if ! command -v mariadbd >/dev/null; then
  apt-get update
  DEBIAN_FRONTEND=noninteractive apt-get install -y mariadb-server
fi
mariadb-admin ping >/dev/null 2>&1 || service mariadb start
mariadb <<'SQL'
DROP DATABASE IF EXISTS posreport;
CREATE DATABASE posreport;
CREATE USER IF NOT EXISTS 'pos'@'localhost' IDENTIFIED BY 'pos';
GRANT ALL ON posreport.* TO 'pos'@'localhost';
SQL
mariadb posreport < src/schema.sql
