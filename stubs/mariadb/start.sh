#!/usr/bin/env bash
# Stand-in for the Oracle database: makes a MariaDB server run (as root, no systemd), creates the
# database kmf (binary, no-pad collation: text compares as in Oracle) and its user kmf/kmf afresh,
# and loads src/KMF.sql and oracle.sql in Oracle mode.
set -e
cd "$(dirname "$0")/../.."
if ! command -v mysqld_safe >/dev/null; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mariadb-server >/dev/null
fi
if ! mariadb -e 'SELECT 1' >/dev/null 2>&1; then
  mkdir -p /run/mysqld
  chown mysql:mysql /run/mysqld
  (setsid mysqld_safe >/dev/null 2>&1 &)
  for i in $(seq 60); do
    mariadb -e 'SELECT 1' >/dev/null 2>&1 && break
    sleep 1
  done
fi
mariadb <<'SQL'
DROP DATABASE IF EXISTS kmf;
CREATE DATABASE kmf CHARACTER SET utf8mb4 COLLATE utf8mb4_nopad_bin;
CREATE USER IF NOT EXISTS 'kmf'@'localhost' IDENTIFIED BY 'kmf';
GRANT ALL ON kmf.* TO 'kmf'@'localhost';
SQL
{ echo "SET sql_mode = 'ORACLE';"; cat src/KMF.sql stubs/mariadb/oracle.sql; } | mariadb kmf
echo "MariaDB ready: database kmf"
