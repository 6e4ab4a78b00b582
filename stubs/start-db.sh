#!/usr/bin/env bash
# Stand-in for the customer's SQL Server: MariaDB on 127.0.0.1, port 3307, database HOLIDAY with
# the login that modMain.Main uses, SQL Server's GetDate() and the tables of db/schema.sql.
# Data and socket live in /tmp/holiday-db. Running it twice does no harm.
set -e
here=$(cd "$(dirname "$0")" && pwd)
dir=/tmp/holiday-db
db="mariadb --socket=$dir/sock"
if ! $db -e 'SELECT 1' >/dev/null 2>&1; then
  mkdir -p "$dir"; [ -d "$dir/data" ] || mariadb-install-db --user=root --datadir="$dir/data" >/dev/null 2>&1
  (setsid mariadbd --user=root --datadir="$dir/data" --socket="$dir/sock" --pid-file="$dir/pid" \
    --bind-address=127.0.0.1 --port=3307 </dev/null >"$dir/log" 2>&1 &)
  for i in $(seq 60); do $db -e 'SELECT 1' >/dev/null 2>&1 && break; sleep 1; done
fi
$db -e 'USE HOLIDAY' 2>/dev/null && exit 0
$db <<SQL
CREATE DATABASE HOLIDAY CHARACTER SET utf8mb4;
CREATE USER IF NOT EXISTS 'APP_DB'@'127.0.0.1' IDENTIFIED BY 'YOUR_DB_PASSWORD';
GRANT ALL ON HOLIDAY.* TO 'APP_DB'@'127.0.0.1';
USE HOLIDAY;
CREATE FUNCTION GetDate() RETURNS DATETIME RETURN NOW();
SOURCE $here/../db/schema.sql
SQL
