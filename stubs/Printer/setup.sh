#!/usr/bin/env bash
# Stand-in for the ward label printers: CUPS queues on 127.0.0.1 whose cups-pdf backend writes each
# job as a PDF into $PTS_PRINTER_DIR/<queue> (default /var/spool/pts-printers/<queue>).
# A Printer's Path names the queue. Installs Debian's cups and printer-driver-cups-pdf when missing,
# starts cupsd when it is not running and adds the queues named as arguments (default PTS_LABELS).
# Run as root.
set -euo pipefail
DIR="${PTS_PRINTER_DIR:-/var/spool/pts-printers}"
if ! command -v cupsd >/dev/null || ! command -v lp >/dev/null || [ ! -x /usr/lib/cups/backend/cups-pdf ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq --no-install-recommends cups cups-client printer-driver-cups-pdf >/dev/null
fi
if [ "$(lpstat -r 2>/dev/null)" != "scheduler is running" ]; then
  (nohup cupsd -f >/dev/null 2>&1 &)
  for i in $(seq 1 30); do [ "$(lpstat -r 2>/dev/null)" = "scheduler is running" ] && break; sleep 1; done
fi
for q in "${@:-PTS_LABELS}"; do
  mkdir -p "$DIR/$q"
  printf 'Out %s\nAnonDirName %s\nLabel 1\nTitlePref 1\n' "$DIR/$q" "$DIR/$q" >"/etc/cups/cups-pdf-$q.conf"
  lpstat -v "$q" >/dev/null 2>&1 || lpadmin -p "$q" -E -v "cups-pdf:/$q" -P /usr/share/ppd/cups-pdf/CUPS-PDF_opt.ppd
done
