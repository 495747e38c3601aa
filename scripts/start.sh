#!/usr/bin/env bash
# Builds PTS and starts it on 127.0.0.1: MariaDB (schema and starting data loaded when empty), the
# stand-ins of stubs/, mono-fastcgi-server4 with stubs/vbnc first on PATH, and nginx in front.
# Run scripts/setup.sh once first. Stop with scripts/stop.sh. PTS_PORT and PTS_FCGI_PORT change
# the ports (8080 and 9000).
set -euo pipefail
ROOT="$(cd "$(dirname "$0")/.." && pwd)"
PORT="${PTS_PORT:-8080}"
FCGI_PORT="${PTS_FCGI_PORT:-9000}"
RUN="$ROOT/.run"
mkdir -p "$RUN/nginx"
cd "$ROOT"
dotnet build PTS.slnx -v q -nologo >"$RUN/build.log" || { cat "$RUN/build.log"; exit 1; }
scripts/db.sh
scripts/stubs.sh
export PATH="$ROOT/stubs/vbnc:$PATH" MONO_IOMAP=all ELMAH_LOG_DIR="$RUN" AD_DIRECTORY_FILE="${AD_DIRECTORY_FILE:-$ROOT/stubs/System.DirectoryServices.AccountManagement/directory.tsv}"
pkill -f "fastcgi-mono-server4.*$ROOT/PTS" && while pgrep -f "fastcgi-mono-server4.*$ROOT/PTS" >/dev/null; do sleep 0.5; done || true
# The old host's closed connections hold the port for a while after it stops: try again until it binds.
for i in $(seq 1 90); do
  nohup fastcgi-mono-server4 /applications=/:"$ROOT/PTS/src" /socket=tcp:127.0.0.1:$FCGI_PORT >"$RUN/fastcgi.log" 2>&1 &
  sleep 1; kill -0 $! 2>/dev/null && break
done
cat >"$RUN/nginx/nginx.conf" <<CONF
pid $RUN/nginx/nginx.pid;
error_log $RUN/nginx/error.log;
events { worker_connections 256; }
http {
  access_log $RUN/nginx/access.log;
  client_body_temp_path $RUN/nginx; proxy_temp_path $RUN/nginx; fastcgi_temp_path $RUN/nginx;
  uwsgi_temp_path $RUN/nginx; scgi_temp_path $RUN/nginx;
  client_max_body_size 20m;
  server {
    listen 127.0.0.1:$PORT;
    root $ROOT/PTS/src;
    location / {
      fastcgi_pass 127.0.0.1:$FCGI_PORT;
      include /etc/nginx/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_param PATH_INFO "";
      fastcgi_param HTTP_HOST \$host:\$server_port;
      fastcgi_read_timeout 600;
      fastcgi_buffering off;
    }
  }
}
CONF
[ -f "$RUN/nginx/nginx.pid" ] && nginx -c "$RUN/nginx/nginx.conf" -s stop 2>/dev/null || true
while [ -f "$RUN/nginx/nginx.pid" ] && kill -0 "$(cat "$RUN/nginx/nginx.pid" 2>/dev/null)" 2>/dev/null; do sleep 0.2; done
nginx -c "$RUN/nginx/nginx.conf"
for i in $(seq 1 120); do curl -sf -o /dev/null "http://127.0.0.1:$PORT/Account/Login" && break; sleep 1; done
echo "PTS is running at http://127.0.0.1:$PORT/ (user admin, password Admin#2026)"
