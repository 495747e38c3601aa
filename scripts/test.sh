#!/usr/bin/env bash
# Builds everything and runs all tests: starts MariaDB (scripts/db.sh) and the server stand-ins
# (scripts/stubs.sh) on 127.0.0.1 first. The tests make their own database, pts_test.
set -euo pipefail
cd "$(dirname "$0")/.."
scripts/db.sh
dotnet build PTS.slnx -v q -nologo
scripts/stubs.sh
dotnet test PTS.slnx --no-build
