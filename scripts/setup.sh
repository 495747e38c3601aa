#!/usr/bin/env bash
# Installs what PTS needs on a fresh Debian 12 machine (run as root): Mono, MariaDB, nginx and the
# Mono FastCGI host, wkhtmltopdf (label and HTML images), ODBC for the PAS stand-in, CUPS and cups-pdf
# for the printer stand-in, and the front-end libraries from the npm registry.
set -euo pipefail
cd "$(dirname "$0")/.."
export DEBIAN_FRONTEND=noninteractive
if ! command -v mono >/dev/null || ! command -v fastcgi-mono-server4 >/dev/null || ! command -v mysqld_safe >/dev/null \
   || ! command -v nginx >/dev/null || ! command -v wkhtmltoimage >/dev/null || ! command -v odbcinst >/dev/null \
   || ! command -v cupsd >/dev/null || [ ! -x /usr/lib/cups/backend/cups-pdf ]; then
  apt-get update -qq
  apt-get install -y -qq mono-complete mono-fastcgi-server4 libmono-microsoft-web-infrastructure1.0-cil \
    mariadb-server nginx-light wkhtmltopdf unixodbc odbc-mariadb cups cups-client printer-driver-cups-pdf >/dev/null
fi
(cd PTS/src && npm install --no-audit --no-fund --loglevel=error)
