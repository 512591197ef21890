#!/usr/bin/env bash
# Starts the private MariaDB server that the Oracle back-end runs on (through the stand-in
# stubs/Oracle.DataAccess): 127.0.0.1, port 3307 (ALROTO_DB_PORT), its own data folder
# /tmp/alroto-mariadb (ALROTO_DB_DIR), lower_case_table_names=1. A server already running there is
# reused. Each run drops and recreates database alroto (user alroto/alroto, role PG_GED_USAGER), then
# loads in sql_mode=ORACLE the schema 010_GALMEZAWeldarexAlroToGEDOracleDA/src/Schema/schema.sql and
# the stand-in's setup SQL stubs/Oracle.DataAccess/setup.sql. Runs as root (as CI does).
set -euo pipefail
root=$(cd "$(dirname "$0")/.." && pwd)
dir=${ALROTO_DB_DIR:-/tmp/alroto-mariadb}
port=${ALROTO_DB_PORT:-3307}
sock="$dir/mysqld.sock"
schema="$root/010_GALMEZAWeldarexAlroToGEDOracleDA/src/Schema/schema.sql"
setup="$root/stubs/Oracle.DataAccess/setup.sql"

client() { mariadb --no-defaults --protocol=socket --socket="$sock" -uroot "$@"; }

if ! client -e "SELECT 1" >/dev/null 2>&1; then
  mkdir -p "$dir"
  if [ ! -d "$dir/data/mysql" ]; then
    rm -rf "$dir/data"
    mariadb-install-db --no-defaults --user=root --datadir="$dir/data" --lower-case-table-names=1 \
      --auth-root-authentication-method=socket --skip-test-db >"$dir/install.log" 2>&1 \
      || { cat "$dir/install.log" >&2; exit 1; }
  fi
  rm -f "$sock" "$dir/mysqld.pid"
  setsid mariadbd --no-defaults --user=root --datadir="$dir/data" --socket="$sock" --pid-file="$dir/mysqld.pid" \
    --port="$port" --bind-address=127.0.0.1 --lower-case-table-names=1 \
    --character-set-server=utf8mb4 --collation-server=utf8mb4_general_ci \
    --log-error="$dir/error.log" </dev/null >/dev/null 2>&1 &
  for _ in $(seq 1 60); do
    client -e "SELECT 1" >/dev/null 2>&1 && break
    sleep 0.5
  done
  client -e "SELECT 1" >/dev/null 2>&1 || { echo "MariaDB did not start, see $dir/error.log" >&2; tail -20 "$dir/error.log" >&2; exit 1; }
fi

client <<'SQL'
DROP DATABASE IF EXISTS alroto;
CREATE DATABASE alroto CHARACTER SET utf8mb4 COLLATE utf8mb4_general_ci;
CREATE USER IF NOT EXISTS 'alroto'@'127.0.0.1' IDENTIFIED BY 'alroto';
CREATE USER IF NOT EXISTS 'alroto'@'localhost' IDENTIFIED BY 'alroto';
CREATE ROLE IF NOT EXISTS PG_GED_USAGER;
GRANT ALL PRIVILEGES ON alroto.* TO PG_GED_USAGER;
GRANT ALL PRIVILEGES ON alroto.* TO 'alroto'@'127.0.0.1';
GRANT ALL PRIVILEGES ON alroto.* TO 'alroto'@'localhost';
GRANT PG_GED_USAGER TO 'alroto'@'127.0.0.1';
GRANT PG_GED_USAGER TO 'alroto'@'localhost';
FLUSH PRIVILEGES;
SQL

# Oracle script form to the client's: a statement ends with ';' at the end of a line, a PL/SQL body
# (CREATE FUNCTION/PROCEDURE/TRIGGER/PACKAGE, DECLARE, BEGIN) with a line holding only '/'.
to_client() {
  awk 'BEGIN { print "SET sql_mode = '"'"'ORACLE'"'"';"; print "DELIMITER $$"; block = 0; buf = "" }
    {
      line = $0; up = toupper(line)
      if (!block && buf == "" && line ~ /^[ \t]*(--.*)?$/) next
      if (!block && buf == "" && up ~ /^[ \t]*(CREATE[ \t]+(OR[ \t]+REPLACE[ \t]+)?(FUNCTION|PROCEDURE|TRIGGER|PACKAGE)|DECLARE|BEGIN)/) block = 1
      if (block) {
        if (line ~ /^[ \t]*\/[ \t]*$/) { printf "%s$$\n", buf; buf = ""; block = 0 }
        else buf = buf line "\n"
        next
      }
      buf = buf line "\n"
      if (line ~ /;[ \t]*$/) { sub(/;[ \t]*\n$/, "\n", buf); printf "%s$$\n", buf; buf = "" }
    }
    END { if (buf != "") printf "%s$$\n", buf }' "$1"
}

log="$dir/schema.log"
: >"$log"
for f in "$schema" "$setup"; do
  [ -f "$f" ] || continue
  to_client "$f" | client --force alroto 2>>"$log" || true
done
if [ -s "$log" ]; then
  echo "start-db.sh: $(grep -c '^ERROR' "$log") statement(s) of the schema/setup SQL failed, see $log" >&2
fi
