#!/usr/bin/env bash
# Builds everything, prepares a run folder with the stand-ins, runs the tests under Mono and
# prints the closing line "N passed, N failed" (README: Test).
source "$(dirname "$0")/scripts/common.sh"
build tests || exit 1
RUN=$ROOT/run/test
rm -rf "$RUN"
prepare_run "$RUN"
# With QOE_DATA set, the stand-ins already running (and their data folder) are used.
if [ -z "${QOE_DATA:-}" ]; then
  start_standins "$RUN" || { stop_standins; exit 1; }
  export QOE_DATA=$RUN/qoe
fi
export PRIDENOR_RUN=$RUN PATH=$RUN:$PATH
cd "$RUN"
mono ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe \
  "$ROOT/tests/bin/Debug/net48/Pridenor.Tests.dll" -parallel none -noshadow -noappdomain "$@" 2>&1 | tee "$RUN/xunit.log"
stop_standins
line=$(grep -E 'Total: [0-9]+, Errors: [0-9]+, Failed: [0-9]+' "$RUN/xunit.log" | tail -n 1)
[ -n "$line" ] || { echo "0 passed, 1 failed"; exit 1; }
total=$(sed -E 's/.*Total: ([0-9]+).*/\1/' <<<"$line")
errors=$(sed -E 's/.*Errors: ([0-9]+).*/\1/' <<<"$line")
failed=$(sed -E 's/.*Failed: ([0-9]+).*/\1/' <<<"$line")
skipped=$(sed -E 's/.*Skipped: ([0-9]+).*/\1/' <<<"$line")
echo "$((total - failed - skipped)) passed, $((failed + errors)) failed"
[ "$failed" = 0 ] && [ "$errors" = 0 ]
