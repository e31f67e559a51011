#!/usr/bin/env bash
# Starts the SQL Server stand-in: a throwaway PostgreSQL 15 cluster in run/sqlserver/ (run as the
# postgres user when started by root; if that user cannot reach the repo's folder, the cluster
# goes to a temporary folder named in run/sqlserver/pgdir), the databases made from the project's
# schema files (017_MelsaRiaX9SQL/database/*.sql -> X9ImageClearing, 001_ElroRiaData/database/*.sql
# -> ElroRia), then the TDS listener on 127.0.0.1:${SQLSTANDIN_PORT:-1433}. Stop it with stop.sh.
set -eu
here="$(cd "$(dirname "$0")" && pwd)"; repo="$(cd "$here/../.." && pwd)"
run="$repo/run/sqlserver"
pgport="${SQLSTANDIN_PGPORT:-5433}"; port="${SQLSTANDIN_PORT:-1433}"
bin=/usr/lib/postgresql/15/bin
as_pg() { if [ "$(id -u)" = 0 ]; then (cd / && runuser -u postgres -- "$@"); else "$@"; fi; }
psql_() { as_pg /usr/bin/psql -X -h 127.0.0.1 -p "$pgport" -U postgres -v ON_ERROR_STOP=1 -q "$@"; }

bash "$here/stop.sh" >/dev/null 2>&1 || true
# another server (another worktree's stand-in) on either port: fail rather than use it
for p in "$pgport" "$port"; do
  for i in $(seq 1 10); do (exec 3<>"/dev/tcp/127.0.0.1/$p") 2>/dev/null || continue 2; sleep 0.5; done
  echo "port $p on 127.0.0.1 is in use: set SQLSTANDIN_PORT / SQLSTANDIN_PGPORT" >&2; exit 1
done
mkdir -p "$run"; pgdir="$run"
if [ "$(id -u)" = 0 ]; then
  chown postgres "$run"
  runuser -u postgres -- test -w "$run" || { pgdir="$(mktemp -d /tmp/sqlstandin-pg.XXXXXX)"; chown postgres "$pgdir"; }
fi
echo "$pgdir" > "$run/pgdir"
rm -rf "$pgdir/pgdata"
as_pg "$bin/initdb" -D "$pgdir/pgdata" -U postgres -A trust -E UTF8 --no-locale >/dev/null
as_pg "$bin/pg_ctl" -D "$pgdir/pgdata" -l "$pgdir/postgres.log" -w -o "-p $pgport -h 127.0.0.1 -k $pgdir" start >/dev/null ||
  { tail -n 5 "$pgdir/postgres.log" >&2; echo "PostgreSQL did not start on port $pgport; see $pgdir/postgres.log" >&2; exit 1; }
psql_ -d template1 < "$here/compat.sql"
for spec in "x9imageclearing:017_MelsaRiaX9SQL/database" "elroria:001_ElroRiaData/database"; do
  name="${spec%%:*}"; dir="$repo/${spec#*:}"
  psql_ -d postgres -c "CREATE DATABASE $name"
  if [ -d "$dir" ]; then
    for f in $(ls "$dir"/*.sql 2>/dev/null | sort); do psql_ -d "$name" < "$f"; done
  fi
done

dotnet build "$here/SqlServer.csproj" -c Release -nologo -v q >/dev/null
nohup dotnet "$here/bin/Release/SqlServer.dll" --port="$port" --pg="Host=127.0.0.1;Port=$pgport;Username=postgres" \
  > "$run/sqlserver.log" 2>&1 &
echo $! > "$run/sqlserver.pid"
for i in $(seq 1 60); do
  kill -0 "$(cat "$run/sqlserver.pid")" 2>/dev/null || break
  if (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null; then echo "SQL Server stand-in on 127.0.0.1:$port (PostgreSQL on 127.0.0.1:$pgport)"; exit 0; fi
  sleep 0.5
done
echo "SQL Server stand-in did not start; see $run/sqlserver.log" >&2; exit 1
