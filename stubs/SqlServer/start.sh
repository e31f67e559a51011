#!/usr/bin/env bash
# Starts the SQL Server stand-in: a throwaway PostgreSQL 15 cluster in run/sqlserver/ (run as the
# postgres user when started by root), the databases made from the project's schema files
# (017_MelsaRiaX9SQL/database/*.sql -> X9ImageClearing, 001_ElroRiaData/database/*.sql -> ElroRia),
# then the TDS listener on 127.0.0.1:${SQLSTANDIN_PORT:-1433}. Stop it with stop.sh.
set -eu
here="$(cd "$(dirname "$0")" && pwd)"; repo="$(cd "$here/../.." && pwd)"
run="$repo/run/sqlserver"; data="$run/pgdata"
pgport="${SQLSTANDIN_PGPORT:-5433}"; port="${SQLSTANDIN_PORT:-1433}"
bin=/usr/lib/postgresql/15/bin
as_pg() { if [ "$(id -u)" = 0 ]; then runuser -u postgres -- "$@"; else "$@"; fi; }
psql_() { as_pg /usr/bin/psql -X -h 127.0.0.1 -p "$pgport" -U postgres -v ON_ERROR_STOP=1 -q "$@"; }

bash "$here/stop.sh" >/dev/null 2>&1 || true
rm -rf "$data"; mkdir -p "$run"
[ "$(id -u)" = 0 ] && chown postgres "$run"
as_pg "$bin/initdb" -D "$data" -U postgres -A trust -E UTF8 --no-locale >/dev/null
as_pg "$bin/pg_ctl" -D "$data" -l "$run/postgres.log" -w -o "-p $pgport -h 127.0.0.1 -k $run" start >/dev/null
psql_ -d template1 -f "$here/compat.sql"
for spec in "x9imageclearing:017_MelsaRiaX9SQL/database" "elroria:001_ElroRiaData/database"; do
  name="${spec%%:*}"; dir="$repo/${spec#*:}"
  psql_ -d postgres -c "CREATE DATABASE $name"
  if [ -d "$dir" ]; then
    for f in $(ls "$dir"/*.sql 2>/dev/null | sort); do psql_ -d "$name" -f "$f"; done
  fi
done

dotnet build "$here/SqlServer.csproj" -c Release -nologo -v q >/dev/null
nohup dotnet "$here/bin/Release/SqlServer.dll" --port="$port" --pg="Host=127.0.0.1;Port=$pgport;Username=postgres" \
  > "$run/sqlserver.log" 2>&1 &
echo $! > "$run/sqlserver.pid"
for i in $(seq 1 60); do
  if (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null; then echo "SQL Server stand-in on 127.0.0.1:$port (PostgreSQL on 127.0.0.1:$pgport)"; exit 0; fi
  sleep 0.5
done
echo "SQL Server stand-in did not start; see $run/sqlserver.log" >&2; exit 1
