#!/usr/bin/env bash
# Builds every project of GaldeLio.sln and runs all tests under Mono (inside Xvfb when no display is set).
set -uo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
export WINDIR="${WINDIR:-./}"
# Mono's machine registry (HKLM) for the tests, which set there what a server's setup leaves: a folder of its own.
export MONO_REGISTRY_PATH="${MONO_REGISTRY_PATH:-$(mktemp -d)}"
dotnet build GaldeLio.sln -nologo -v q || exit 1
xvfb=""
if [ -z "${DISPLAY:-}" ]; then
  # A display of our own for the Windows Forms tests, started and waited for here.
  n=90; while [ -e /tmp/.X$n-lock ] || [ -e /tmp/.X11-unix/X$n ]; do n=$((n+1)); done
  Xvfb :$n -screen 0 1280x1024x24 -nolisten tcp >/dev/null 2>&1 & xvfb=$!
  for i in $(seq 1 100); do [ -e /tmp/.X11-unix/X$n ] && break; sleep 0.1; done
  sleep 1
  export DISPLAY=:$n
  trap 'kill $xvfb 2>/dev/null' EXIT
fi
rc=0; passed=0; failed=0
# One test project at a time: Mono's test hosts side by side on one display are not reliable. A test host
# that Mono hangs or crashes (seen rarely with its Windows Forms) is given one more run of that project.
for p in tests/*/*.vbproj; do
  for try in 1 2; do
    log=$(mktemp)
    timeout 900 dotnet test "$p" --no-build -nologo 2>&1 | tee "$log"
    r=${PIPESTATUS[0]}
    [ $r -eq 0 ] && break
    [ $try -eq 1 ] && echo "== $p: exit code $r, running it once more"
  done
  [ $r -eq 0 ] || rc=1
  passed=$((passed + $(grep -oE 'Passed: +[0-9]+' "$log" | awk '{s+=$2} END {print s+0}')))
  failed=$((failed + $(grep -oE 'Failed: +[0-9]+' "$log" | awk '{s+=$2} END {print s+0}')))
  [ $r -eq 0 ] || grep -qE 'Failed: +[1-9]' "$log" || failed=$((failed + 1))
  rm -f "$log"
done
echo "$passed passed, $failed failed"
exit $rc
