#!/usr/bin/env bash
# Builds everything, starts the 1-Wire stand-in and Xvfb, runs the tests one at a time and
# ends with one line "N passed, N failed".
set -u
cd "$(dirname "$0")"
dotnet build tests/Tests.vbproj -nologo -v q -clp:ErrorsOnly || exit 1
dotnet build stubs/StandIn.vbproj -nologo -v q -clp:ErrorsOnly || exit 1
. stubs/standin.sh
runner=$(ls -d ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48)/xunit.console.exe
# Xvfb picks a free display and writes its number once it takes connections.
: > "$STANDIN_DIR/display"
Xvfb -displayfd 3 -nolisten tcp 3> "$STANDIN_DIR/display" > "$STANDIN_DIR/xvfb.log" 2>&1 &
standin_pids+=($!)
for _ in $(seq 600); do [ -s "$STANDIN_DIR/display" ] && break; sleep 0.1; done
DISPLAY=:$(cat "$STANDIN_DIR/display") LD_PRELOAD="$SERIAL_SHIM" mono "$runner" tests/bin/Debug/net48/Tests.dll \
  -noappdomain -parallel none | tee "$STANDIN_DIR/tests.log"
status=${PIPESTATUS[0]}
totals=$(grep -o "Total: [0-9]*, Errors: [0-9]*, Failed: [0-9]*, Skipped: [0-9]*" "$STANDIN_DIR/tests.log" | tail -1)
read -r total errors failed skipped <<<"$(echo "$totals" | grep -o "[0-9]*" | tr '\n' ' ')"
echo "$((${total:-0} - ${failed:-0} - ${skipped:-0})) passed, $((${failed:-0} + ${errors:-0})) failed"
exit "$status"
