#!/usr/bin/env bash
# Starts the project's MariaDB when it is not running (data in .data/mariadb, 127.0.0.1 on port
# DB_PORT, Oracle mode) and loads db/schema.sql and db/seed.sql into the database named by the
# argument when it is missing; with --fresh it always reloads it.
#   bash db/up.sh [--fresh] DATABASE
set -eu
here=$(cd "$(dirname "$0")/.." && pwd)
fresh=no; [ "${1:-}" = --fresh ] && { fresh=yes; shift; }
db=${1:-appcore}
port=${DB_PORT:-3399}
data=$here/.data/mariadb
sock=/tmp/appcore-db-$port.sock
client() { mariadb --socket="$sock" -uroot "$@"; }
if ! client -e 'SELECT 1' >/dev/null 2>&1; then
  opts=(--user=root --datadir="$data" --lower-case-table-names=1)
  if [ ! -d "$data/mysql" ]; then
    mkdir -p "$data"
    mariadb-install-db "${opts[@]}" --auth-root-authentication-method=socket >"$here/.data/install.log" 2>&1
  fi
  setsid mariadbd "${opts[@]}" --socket="$sock" --port="$port" --bind-address=127.0.0.1 --skip-name-resolve \
    --sql-mode=ORACLE --pid-file="$here/.data/mariadb.pid" --log-error="$here/.data/mariadb.err" </dev/null >/dev/null 2>&1 &
  for _ in $(seq 120); do client -e 'SELECT 1' >/dev/null 2>&1 && break; sleep 0.5; done
  client -e "CREATE USER IF NOT EXISTS appcore@'127.0.0.1' IDENTIFIED BY 'appcore'; GRANT ALL ON *.* TO appcore@'127.0.0.1'"
fi
if [ $fresh = yes ] || ! client -e "USE $db" 2>/dev/null; then
  client -e "DROP DATABASE IF EXISTS $db; CREATE DATABASE $db CHARACTER SET utf8mb4"
  client "$db" < "$here/db/schema.sql"
  client "$db" < "$here/db/seed.sql"
fi
