#!/usr/bin/env bash
# Stops what start.sh started: nginx and fastcgi-mono-server4 of the web site.
here="$(cd "$(dirname "$0")" && pwd)"; run="$here/../run/web"
if [ -f "$run/nginx.pid" ]; then kill "$(cat "$run/nginx.pid")" 2>/dev/null; rm -f "$run/nginx.pid"; fi
if [ -f "$run/fastcgi.pid" ]; then kill "$(cat "$run/fastcgi.pid")" 2>/dev/null; rm -f "$run/fastcgi.pid"; fi
exit 0
