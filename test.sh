#!/usr/bin/env bash
# The test command (README): builds every project, starts the stand-in servers, then runs each
# test project inside the network namespace netduino under Mono; ends with "N passed, N failed".
set -u
cd "$(dirname "$0")"
for project in stubs/Services/Services.vbproj 001_NetduinoMonitoring/example/Example.vbproj tests/*/*.Tests.vbproj; do
  [ -f "$project" ] || continue
  dotnet build -v q -nologo "$project" || exit 1
done
pid=run/services.pid
started=$( { [ -f $pid ] && kill -0 "$(cat $pid)" 2>/dev/null; } || echo yes)
stubs/board.sh services || exit 1
passed=0 failed=0 rc=0
for project in tests/*/*.Tests.vbproj; do
  ip netns exec netduino env MONO_IOMAP=all dotnet test --no-build "$project" 2>&1 | tee run/test.out
  [ "${PIPESTATUS[0]}" -eq 0 ] || rc=1
  counts=$(grep -oE "Failed: +[0-9]+, Passed: +[0-9]+" run/test.out | tail -1 | tr -dc '0-9 ')
  read -r f p <<< "${counts:-1 0}"
  failed=$((failed + f)) passed=$((passed + p))
done
[ -n "$started" ] && kill "$(cat $pid)"
echo "$passed passed, $failed failed"
exit $rc
