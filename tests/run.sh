#!/usr/bin/env bash
# Builds the whole solution and runs every test under Mono; the README's one test command.
# Prints the runner's summary as a closing line "N passed, N failed".
set -uo pipefail
root=$(cd "$(dirname "$0")/.." && pwd)
cd "$root"
export MONO_IOMAP=all
dotnet build AlroTo.sln -c Debug -nologo -v q || exit 1
if [ -x scripts/start-db.sh ]; then scripts/start-db.sh || exit 1; fi
out=tests/bin/Debug/net48
runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
log=$(mktemp)
(cd "$out" && timeout 2400 mono "$runner" Tests.dll -noshadow -parallel none "$@") 2>&1 | tee "$log"
rc=${PIPESTATUS[0]}
line=$(grep -E '^=== TEST EXECUTION SUMMARY|Total: [0-9]+' "$log" | tail -1)
total=$(echo "$line" | sed -n 's/.*Total: \([0-9]*\).*/\1/p'); failed=$(echo "$line" | sed -n 's/.*Failed: \([0-9]*\).*/\1/p')
errors=$(echo "$line" | sed -n 's/.*Errors: \([0-9]*\).*/\1/p'); failed=$(( ${failed:-0} + ${errors:-0} ))
skipped=$(echo "$line" | sed -n 's/.*Skipped: \([0-9]*\).*/\1/p')
total=${total:-0}; failed=${failed:-0}; skipped=${skipped:-0}
echo "$((total - failed - skipped)) passed, $failed failed, $skipped skipped"
[ "$rc" -eq 0 ] && [ "$total" -gt 0 ]
