#!/usr/bin/env bash
# Starts what the programs and tests need on this machine, each only if it is not running yet:
# Debian's MariaDB on 127.0.0.1 (the MySQL server of AntrianLive and the database behind the SQL
# Server stand-in), with the databases antrian (AntrianLive/src/status.sql) and simrs
# (stubs/standin.sql); the SQL Server stand-in (tds-server.js); the referral service stand-in
# (referral-server.js). `start.sh stop` stops what it started.
# Settings: MYSQL_PORT (3306), TDS_PORT (1433), REF_PORT (8088), STANDIN_RUN (stubs/.run).
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
run=${STANDIN_RUN:-$here/.run}
export MYSQL_PORT=${MYSQL_PORT:-3306} TDS_PORT=${TDS_PORT:-1433} REF_PORT=${REF_PORT:-8088}
sock=$run/mysqld.sock
mkdir -p "$run"

alive() { [ -f "$run/$1.pid" ] && kill -0 "$(cat "$run/$1.pid")" 2>/dev/null; }
listening() {
  for _ in $(seq 100); do (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null && return 0; sleep 0.2; done
  echo "nothing answers on port $1; see $run/*.log" >&2; return 1
}

if [ "${1:-}" = stop ]; then
  for p in referral tds mariadb; do
    if alive $p; then kill "$(cat "$run/$p.pid")"; fi
    rm -f "$run/$p.pid"
  done
  exit 0
fi

if ! alive mariadb; then
  [ -d "$run/db/mysql" ] || mariadb-install-db --user=root --datadir="$run/db" > "$run/install.log"
  nohup mariadbd --user=root --datadir="$run/db" --socket="$sock" --port="$MYSQL_PORT" \
    --bind-address=127.0.0.1 --old-mode=NO_NULL_COLLATION_IDS > "$run/mariadb.log" 2>&1 &
  echo $! > "$run/mariadb.pid"
fi
listening "$MYSQL_PORT"
sql() { mariadb --socket="$sock" "$@"; }
sql <<SQL
CREATE DATABASE IF NOT EXISTS antrian;
CREATE DATABASE IF NOT EXISTS simrs;
CREATE USER IF NOT EXISTS 'rs'@'localhost' IDENTIFIED BY 'rs';
CREATE USER IF NOT EXISTS 'rs'@'127.0.0.1' IDENTIFIED BY 'rs';
GRANT ALL ON antrian.* TO 'rs'@'localhost', 'rs'@'127.0.0.1';
GRANT ALL ON simrs.* TO 'rs'@'localhost', 'rs'@'127.0.0.1';
SQL
sql antrian < "$here/../AntrianLive/src/status.sql"
{ echo "SET @ref_port = $REF_PORT;"; cat "$here/standin.sql"; } | sql simrs

[ -d "$here/node_modules" ] || npm ci --prefix "$here" --no-audit --no-fund
for p in tds referral; do
  if ! alive $p; then
    nohup node "$here/$p-server.js" > "$run/$p.log" 2>&1 &
    echo $! > "$run/$p.pid"
  fi
done
listening "$TDS_PORT"
listening "$REF_PORT"
echo "stand-ins running: MariaDB :$MYSQL_PORT, SQL Server stand-in :$TDS_PORT, referral service :$REF_PORT"
