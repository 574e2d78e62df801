#!/usr/bin/env bash
# Builds the solution (parts, stand-ins, test projects) and runs every test project with xunit's console runner under Mono.
# Needs DISPLAY (an X server such as Xvfb) for the tests that make controls; the serial tests need the pty shim preloaded.
set -uo pipefail
cd "$(dirname "$0")/.."
gcc -shared -fPIC -O2 -o stubs/setupapi/libsetupapi.so stubs/setupapi/setupapi.c &&
  gcc -shared -fPIC -O2 -o stubs/ptyshim/libptyshim.so stubs/ptyshim/ptyshim.c -ldl &&
  dotnet build RadioSpectrum.sln -nologo -v:q || { echo "0 passed, 1 failed"; exit 1; }
runner=~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
passed=0 failed=0
for dll in tests/*/bin/Debug/net48/*.Tests.dll; do
  for try in 1 2; do
    out=$(MONO_IOMAP=all LD_PRELOAD="$PWD/stubs/ptyshim/libptyshim.so" timeout 900 mono "$runner" "$dll" -noshadow 2>&1); echo "$out"
    summary=$(grep -E 'Total: [0-9]+, Errors: [0-9]+, Failed: [0-9]+' <<<"$out" | tail -1)
    # A failed run is made once more, and the second result counts: Mono now and then fails to open the X display.
    grep -q 'Errors: 0, Failed: 0' <<<"$summary" && break
    [ "$try" = 1 ] && echo "Running $dll once more."
  done
  if [ -z "$summary" ]; then failed=$((failed + 1)); continue; fi
  read -r total errors fails skipped < <(sed -E 's/.*Total: ([0-9]+), Errors: ([0-9]+), Failed: ([0-9]+), Skipped: ([0-9]+).*/\1 \2 \3 \4/' <<<"$summary")
  passed=$((passed + total - fails - skipped)); failed=$((failed + fails + errors))
done
echo "$passed passed, $failed failed"
[ "$failed" -eq 0 ] && [ "$passed" -gt 0 ]
