#!/usr/bin/env bash
# Builds the web site's folder (X9Web and the assemblies it uses into site/bin) and starts the site:
# fastcgi-mono-server4 on 127.0.0.1:${WEB_FCGI_PORT:-9580} behind nginx on 127.0.0.1:${WEB_PORT:-8580}
# (http://127.0.0.1:8580/Default.aspx). Its database is the SQL Server stand-in (bash
# stubs/SqlServer/start.sh). Sign in with an account of site/App_Data/users.txt. Stop with stop.sh.
# WEB_SKIP_BUILD=1 starts the site as built.
set -eu
here="$(cd "$(dirname "$0")" && pwd)"; repo="$(cd "$here/.." && pwd)"
site="$here/site"; run="$repo/run/web"
port="${WEB_PORT:-8580}"; fport="${WEB_FCGI_PORT:-9580}"

bash "$here/stop.sh" >/dev/null 2>&1 || true
mkdir -p "$run/tmp"
if [ "${WEB_SKIP_BUILD:-}" != 1 ]; then dotnet build "$here/X9Web.csproj" -c Release -nologo -v q; fi
for d in DropImport DropImportRecovery ReturnICL Reports Posting PaperCapture PaperCaptureArchive ScannerUpload; do
  mkdir -p "$site/App_Data/$d"
done
mkdir -p "$site/Temp" "$site/TempDir"

user=""; [ "$(id -u)" = 0 ] && user="user root;"
cat > "$run/nginx.conf" <<EOF
$user
worker_processes 1;
pid $run/nginx.pid;
error_log $run/nginx-error.log;
events { worker_connections 64; }
http {
  include /etc/nginx/mime.types;
  access_log $run/nginx-access.log;
  client_body_temp_path $run/tmp/body;
  fastcgi_temp_path $run/tmp/fastcgi;
  proxy_temp_path $run/tmp/proxy;
  client_max_body_size 64m;
  server {
    listen 127.0.0.1:$port;
    root $site;
    index Default.aspx;
    location ~* ^/(js|images|App_Themes)/.*\.(js|css|png|gif|jpg)\$ { }
    location / {
      fastcgi_pass 127.0.0.1:$fport;
      fastcgi_index Default.aspx;
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
    }
  }
}
EOF

cd "$site"
LD_LIBRARY_PATH="$site/bin${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}" MONO_IOMAP=all nohup fastcgi-mono-server4 /applications=/:"$site" /socket=tcp:127.0.0.1:"$fport" /loglevels=Standard,Error \
  > "$run/fastcgi.log" 2>&1 &
echo $! > "$run/fastcgi.pid"
nginx -c "$run/nginx.conf" -p "$run"
for i in $(seq 1 60); do
  kill -0 "$(cat "$run/fastcgi.pid")" 2>/dev/null || { cat "$run/fastcgi.log"; exit 1; }
  if (exec 3<>"/dev/tcp/127.0.0.1/$fport") 2>/dev/null; then echo "X9 web site on http://127.0.0.1:$port/"; exit 0; fi
  sleep 1
done
echo "fastcgi-mono-server4 did not start; see $run/fastcgi.log" >&2; exit 1
