#!/usr/bin/env bash
# Stops what start.sh started: the SQL Server stand-in and its PostgreSQL cluster.
here="$(cd "$(dirname "$0")" && pwd)"
data="$here/pgdata"
[ -f "$data/standin.pid" ] && kill "$(cat "$data/standin.pid")" 2>/dev/null && rm -f "$data/standin.pid"
bin="$(dirname "$(ls -d /usr/lib/postgresql/*/bin/pg_ctl 2>/dev/null | sort -V | tail -1)")"
[ -f "$data/PG_VERSION" ] && runuser -u postgres -- "$bin/pg_ctl" -D "$data" -m fast stop >/dev/null 2>&1
exit 0
