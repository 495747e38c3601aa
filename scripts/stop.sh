#!/usr/bin/env bash
# Stops the site, its host and the stand-ins that scripts/start.sh started (MariaDB keeps running).
ROOT="$(cd "$(dirname "$0")/.." && pwd)"
[ -f "$ROOT/.run/nginx/nginx.pid" ] && nginx -c "$ROOT/.run/nginx/nginx.conf" -s stop
pkill -f "fastcgi-mono-server4.*$ROOT/PTS"
pkill -f "$ROOT/stubs/"
exit 0
