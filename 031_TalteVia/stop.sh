#!/usr/bin/env bash
# Stops what start.sh started: nginx and fastcgi-mono-server4 of the web site, and waits until both have ended
# and the fastcgi port (WEB_FCGI_PORT, 9580) is free, so start.sh can bind it again right after.
here="$(cd "$(dirname "$0")" && pwd)"; run="$here/../run/web"; fport="${WEB_FCGI_PORT:-9580}"
pids=""
for f in nginx fastcgi; do
  if [ -f "$run/$f.pid" ]; then p="$(cat "$run/$f.pid")"; kill "$p" 2>/dev/null && pids="$pids $p"; rm -f "$run/$f.pid"; fi
done
for i in $(seq 1 60); do
  busy=""
  for p in $pids; do kill -0 "$p" 2>/dev/null && busy=1; done
  [ -z "$busy" ] && ! (exec 3<>"/dev/tcp/127.0.0.1/$fport") 2>/dev/null && break
  sleep 0.5
done
exit 0
