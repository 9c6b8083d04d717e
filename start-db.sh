#!/usr/bin/env bash
# Starts the MariaDB server that the tests and the example use: installs mariadb-server from Debian's
# packages when it is missing, runs it on 127.0.0.1:3307 with its data in db-data/ and
# lower_case_table_names=1, creates the database bakery and its user, and loads src/schema.sql.
# It can run again: a running server is kept, and the schema is loaded anew.
set -e
cd "$(dirname "$0")"
if ! command -v mariadbd >/dev/null; then
  apt-get update -q
  DEBIAN_FRONTEND=noninteractive apt-get install -y -q mariadb-server mariadb-client
fi
data="$PWD/db-data"
socket="$data/mariadb.sock"
if [ ! -d "$data/mysql" ]; then
  mariadb-install-db --user=root --datadir="$data" >/dev/null
fi
if ! mariadb-admin --socket="$socket" ping >/dev/null 2>&1; then
  mariadbd --user=root --datadir="$data" --socket="$socket" --pid-file="$data/mariadb.pid" \
    --bind-address=127.0.0.1 --port=3307 --lower-case-table-names=1 \
    --log-error="$data/error.log" </dev/null >/dev/null 2>&1 &
  for i in $(seq 60); do
    mariadb-admin --socket="$socket" ping >/dev/null 2>&1 && break
    sleep 1
  done
fi
mariadb --socket="$socket" <<'SQL'
CREATE DATABASE IF NOT EXISTS bakery;
CREATE USER IF NOT EXISTS 'bakery'@'127.0.0.1' IDENTIFIED BY 'bakery';
GRANT ALL ON bakery.* TO 'bakery'@'127.0.0.1';
SQL
mariadb --socket="$socket" bakery < src/schema.sql
