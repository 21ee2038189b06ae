#!/usr/bin/env bash
# Builds and runs the tests with what they need: MariaDB and the SQL Server stand-in
# (stubs/SqlServer/start.sh), and an X display (Xvfb on :99 when DISPLAY is not set).
set -euo pipefail
top=$(cd "$(dirname "$0")/.." && pwd)
bash "$top/stubs/SqlServer/start.sh"
if [ -z "${DISPLAY:-}" ]; then
  export DISPLAY=:99
  if [ ! -e /tmp/.X11-unix/X99 ]; then
    Xvfb :99 -screen 0 1024x768x24 >/dev/null 2>&1 &
    for _ in $(seq 50); do [ -e /tmp/.X11-unix/X99 ] && break; sleep 0.2; done
  fi
fi
log=$(mktemp)
status=0
dotnet test "$top/tests/VentaUltimoItem.Tests.vbproj" 2>&1 | tee "$log" || status=$?
sed -nE 's/.*Failed: +([0-9]+), Passed: +([0-9]+).*/\2 passed, \1 failed/p' "$log"
exit $status
