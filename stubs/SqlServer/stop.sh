#!/usr/bin/env bash
# Stops what start.sh started: the TDS listener and the throwaway PostgreSQL cluster.
here="$(cd "$(dirname "$0")" && pwd)"; run="$here/../../run/sqlserver"
if [ -f "$run/sqlserver.pid" ]; then kill "$(cat "$run/sqlserver.pid")" 2>/dev/null; rm -f "$run/sqlserver.pid"; fi
pgdir="$(cat "$run/pgdir" 2>/dev/null || echo "$run")"
if [ -f "$pgdir/pgdata/postmaster.pid" ]; then
  if [ "$(id -u)" = 0 ]; then cd / && runuser -u postgres -- /usr/lib/postgresql/15/bin/pg_ctl -D "$pgdir/pgdata" -m fast -w stop
  else /usr/lib/postgresql/15/bin/pg_ctl -D "$pgdir/pgdata" -m fast -w stop; fi
fi
