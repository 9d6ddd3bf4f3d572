#!/usr/bin/env bash
# Starts the SQL Server stand-in: a PostgreSQL cluster of its own (in pgdata/ here, run as the
# non-root user postgres, on 127.0.0.1:5433), then the stand-in on 127.0.0.1:14330, which creates
# its database anew and loads src/VSDDB.sql through itself. stop.sh stops both.
set -euo pipefail
here="$(cd "$(dirname "$0")" && pwd)"
if (exec 3<>/dev/tcp/127.0.0.1/14330) 2>/dev/null; then
  echo "SQL Server stand-in already running on 127.0.0.1,14330"; exit 0
fi
if ! ls /usr/lib/postgresql/*/bin/initdb >/dev/null 2>&1; then
  apt-get update && apt-get install -y postgresql
fi
bin="$(dirname "$(ls -d /usr/lib/postgresql/*/bin/initdb | sort -V | tail -1)")"
pg=(runuser -u postgres --)
data="$here/pgdata"
if [ ! -f "$data/PG_VERSION" ]; then
  mkdir -p "$data" && chown postgres "$data"
  "${pg[@]}" "$bin/initdb" -D "$data" -U postgres --auth=trust --locale=C -E UTF8 >/dev/null
fi
if ! "${pg[@]}" "$bin/pg_ctl" -D "$data" status >/dev/null 2>&1; then
  "${pg[@]}" "$bin/pg_ctl" -D "$data" -l "$data/server.log" -w \
    -o "-p 5433 -k $data -c listen_addresses=127.0.0.1 -c max_connections=300" start >/dev/null
fi
build=$(dotnet build "$here" -c Release -nologo -v q -clp:ErrorsOnly) || { echo "$build" >&2; exit 1; }
out="$here/bin/Release/net10.0"
nohup dotnet "$out/SqlServerStandIn.dll" "$here/StandIn.config" >"$data/standin.log" 2>&1 &
echo $! >"$data/standin.pid"
for _ in $(seq 1 120); do
  if grep -q "listening" "$data/standin.log"; then echo "SQL Server stand-in running on 127.0.0.1,14330"; exit 0; fi
  if ! kill -0 "$(cat "$data/standin.pid")" 2>/dev/null; then cat "$data/standin.log"; exit 1; fi
  sleep 0.5
done
cat "$data/standin.log"; exit 1
