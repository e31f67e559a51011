#!/usr/bin/env bash
# Stops the accounting SOA stand-in started by start.sh.
here="$(cd "$(dirname "$0")" && pwd)"; pidfile="$here/../../run/soa/soa.pid"
[ -f "$pidfile" ] && kill "$(cat "$pidfile")" 2>/dev/null; rm -f "$pidfile"
