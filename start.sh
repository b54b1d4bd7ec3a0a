#!/usr/bin/env bash
# Starts PostgreSQL (making the role, database and schema when missing), builds the site into src/bin and
# serves it on http://127.0.0.1:8080: fastcgi-mono-server4 on 127.0.0.1:9000 behind nginx (conf/nginx.conf).
# Leaves it all running; logs and pid files go to run/. `./start.sh stop` stops the site's servers.
set -euo pipefail
root=$(cd "$(dirname "$0")" && pwd)
cluster=$(ls /etc/postgresql | sort -n | tail -1)
mkdir -p "$root/run"
for pidfile in "$root"/run/*.pid; do
  pid=$(cat "$pidfile" 2>/dev/null) && kill "$pid" 2>/dev/null && while kill -0 "$pid" 2>/dev/null; do sleep 0.2; done
  rm -f "$pidfile"
done
[ "${1:-}" = stop ] && exit 0

pg_ctlcluster "$cluster" main status >/dev/null 2>&1 || pg_ctlcluster "$cluster" main start
as_postgres() { (cd / && su postgres -c "psql -tAc \"$1\""); }
[ "$(as_postgres "SELECT 1 FROM pg_roles WHERE rolname = 'mrd'")" = 1 ] || as_postgres "CREATE ROLE mrd LOGIN PASSWORD 'mrd'"
[ "$(as_postgres "SELECT 1 FROM pg_database WHERE datname = 'mrd'")" = 1 ] || as_postgres "CREATE DATABASE mrd OWNER mrd"
PGPASSWORD=mrd PGOPTIONS=--client-min-messages=warning \
  psql -h 127.0.0.1 -U mrd -d mrd -q -v ON_ERROR_STOP=1 -f "$root/src/App_Data/schema.sql"

dotnet build "$root/src/App.vbproj" -nologo -v q

nohup fastcgi-mono-server4 /applications=/:"$root/src" /socket=tcp:127.0.0.1:9000 > "$root/run/fastcgi.log" 2>&1 &
echo $! > "$root/run/fastcgi.pid"
nohup nginx -p "$root" -c conf/nginx.conf > "$root/run/nginx.log" 2>&1 &

for _ in $(seq 60); do
  [ "$(curl -s -o /dev/null -w '%{http_code}' http://127.0.0.1:8080/SignIn.axd)" = 200 ] && { echo "Serving on http://127.0.0.1:8080"; exit 0; }
  sleep 1
done
echo "The site did not answer; see $root/run/" >&2
exit 1
