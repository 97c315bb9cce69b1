#!/usr/bin/env bash
# Builds the program, its stand-ins and tests, then runs the tests under Mono in an Xvfb display.
# Extra arguments go to the xunit console (for example: -class HealthyEdgeLite.Tests.FitTests).
set -u
cd "$(dirname "$0")"
dotnet build tests/HealthyEdgeLite.Tests/HealthyEdgeLite.Tests.vbproj -v q -nologo -clp:ErrorsOnly || exit 1
export MONO_IOMAP=all
if [ -z "${DISPLAY:-}" ]; then
  n=97; while [ -e /tmp/.X$n-lock ]; do n=$((n + 1)); done
  Xvfb :$n -screen 0 1280x1024x24 >/dev/null 2>&1 & xvfb=$!
  export DISPLAY=:$n
  sleep 1
fi
# A MsgBox waits for a click: click its OK (or Yes) button while the tests run. Xvfb has no window
# manager, so the button is clicked with the mouse rather than given the focus.
( while sleep 0.5; do
    for w in $(xdotool search --onlyvisible --name '^(OK|Yes)$' 2>/dev/null); do
      xdotool mousemove --window "$w" 5 5 click 1 2>/dev/null
    done
  done ) & closer=$!
out=$(mktemp)
runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
mono "$runner" tests/HealthyEdgeLite.Tests/bin/Debug/net48/HealthyEdgeLite.Tests.dll -noshadow -parallel none "$@" | tee $out
rc=${PIPESTATUS[0]}
kill $closer ${xvfb:-} 2>/dev/null
summary=$(grep -E "Total: [0-9]+" $out | tail -1)
total=$(sed -E 's/.*Total: ([0-9]+).*/\1/' <<<"$summary")
failed=$(sed -E 's/.*Failed: ([0-9]+).*/\1/' <<<"$summary")
errors=$(sed -E 's/.*Errors: ([0-9]+).*/\1/' <<<"$summary")
[ -n "$summary" ] && echo "$((total - failed)) passed, $((failed + errors)) failed"
rm -f "$out"
exit $rc
