#!/usr/bin/env bash
# Builds and runs the tests with what they need: MariaDB and the SQL Server stand-in
# (stubs/SqlServer/start.sh), and an X display (a new Xvfb when DISPLAY is not set).
set -euo pipefail
top=$(cd "$(dirname "$0")/.." && pwd)
bash "$top/stubs/SqlServer/start.sh"
if [ -z "${DISPLAY:-}" ]; then
  # Xvfb picks a free display itself, so a stale socket of another one is no matter.
  display=$(mktemp)
  Xvfb -displayfd 3 -screen 0 1024x768x24 3>"$display" >/dev/null 2>&1 &
  for _ in $(seq 100); do [ -s "$display" ] && break; sleep 0.2; done
  [ -s "$display" ] || { echo "Xvfb did not start" >&2; exit 1; }
  export DISPLAY=:$(cat "$display")
fi
log=$(mktemp)
status=0
dotnet test "$top/tests/VentaUltimoItem.Tests.vbproj" 2>&1 | tee "$log" || status=$?
sed -nE 's/.*Failed: +([0-9]+), Passed: +([0-9]+).*/\2 passed, \1 failed/p' "$log"
exit $status
