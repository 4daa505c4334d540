#!/usr/bin/env bash
# Builds every project of GaldeLio.sln and runs all tests under Mono (inside Xvfb when no display is set).
set -uo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
export WINDIR="${WINDIR:-./}"
dotnet build GaldeLio.sln -nologo -v q || exit 1
run=()
[ -n "${DISPLAY:-}" ] || run=(xvfb-run -a)
log=$(mktemp)
"${run[@]}" dotnet test GaldeLio.sln --no-build -nologo 2>&1 | tee "$log"
rc=${PIPESTATUS[0]}
passed=$(grep -oE 'Passed: +[0-9]+' "$log" | awk '{s+=$2} END {print s+0}')
failed=$(grep -oE 'Failed: +[0-9]+' "$log" | awk '{s+=$2} END {print s+0}')
rm -f "$log"
echo "${passed:-0} passed, ${failed:-0} failed"
exit $rc
