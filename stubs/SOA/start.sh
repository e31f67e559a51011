#!/usr/bin/env bash
# Starts the accounting SOA stand-in on 127.0.0.1:${SOA_PORT:-8087} (state from seed.json, kept in
# memory: every start begins from the seed). Stop it with stop.sh.
set -eu
here="$(cd "$(dirname "$0")" && pwd)"; repo="$(cd "$here/../.." && pwd)"
run="$repo/run/soa"; port="${SOA_PORT:-8087}"
bash "$here/stop.sh" >/dev/null 2>&1 || true
mkdir -p "$run"
dotnet build "$here/SOA.csproj" -c Release -nologo -v q >/dev/null
nohup dotnet "$here/bin/Release/SOA.dll" --port="$port" > "$run/soa.log" 2>&1 &
echo $! > "$run/soa.pid"
for i in $(seq 1 60); do
  kill -0 "$(cat "$run/soa.pid")" 2>/dev/null || break
  if (exec 3<>"/dev/tcp/127.0.0.1/$port") 2>/dev/null; then echo "SOA stand-in on http://127.0.0.1:$port/soa"; exit 0; fi
  sleep 0.5
done
echo "SOA stand-in did not start; see $run/soa.log" >&2; exit 1
