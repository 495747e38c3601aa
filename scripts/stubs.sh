#!/usr/bin/env bash
# Starts the stand-ins of stubs/ that run as servers on 127.0.0.1 (see the README).
set -euo pipefail
ROOT="$(cd "$(dirname "$0")/.." && pwd)"
RUN="$ROOT/.run"
mkdir -p "$RUN"
start() { # name, command...
  pkill -f "${*:2}" 2>/dev/null || true
  nohup "${@:2}" >"$RUN/$1.log" 2>&1 &
}
start reportserver mono "$ROOT/stubs/ReportServer/bin/Debug/net48/ReportServer.exe" 8085
start mailserver mono "$ROOT/stubs/MailServer/bin/Debug/net48/MailServer.exe" 2525 "$RUN/mail"
start smsgateway mono "$ROOT/stubs/SmsGateway/bin/Debug/net48/SmsGateway.exe" 8087 "$RUN/sms"
start renrario mono "$ROOT/stubs/Renrario/bin/Debug/net48/Renrario.exe" 8088
bash "$ROOT/stubs/Printer/setup.sh"
mysql < "$ROOT/stubs/PAS/pas.sql"
start hl7peer mono "$ROOT/stubs/HL7Peer/bin/Debug/net48/HL7Peer.exe" 2575 "$RUN/hl7peer.log"
