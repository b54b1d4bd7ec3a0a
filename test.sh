#!/usr/bin/env bash
# Starts everything as start.sh does, runs the tests against the running site, then stops what it started.
set -uo pipefail
root=$(cd "$(dirname "$0")" && pwd)
cluster=$(ls /etc/postgresql | sort -n | tail -1)
pg_ctlcluster "$cluster" main status >/dev/null 2>&1 && pg_was_up=1 || pg_was_up=0
stop() {
  "$root/start.sh" stop
  [ "$pg_was_up" = 1 ] || pg_ctlcluster "$cluster" main stop
}
trap stop EXIT
"$root/start.sh" || exit 1
dotnet test "$root/tests/Tests.vbproj" -nologo
