#!/usr/bin/env bash
# Builds every part, stand-in and test project (Suite.sln), then runs all the tests under Mono on a virtual display.
# Ends with the runner's summary as one line: "N passed, N failed".
set -uo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build Suite.sln -nologo -v q -clp:ErrorsOnly || { echo "build failed"; exit 2; }
for setup in stubs/*/setup.sh; do [ -f "$setup" ] && { bash "$setup" || { echo "$setup failed"; exit 2; }; }; done
for env in stubs/*/env.sh; do [ -f "$env" ] && source "$env"; done
runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
mapfile -t dlls < <(ls tests/*/bin/Debug/net48/*.Tests.dll)
out=$(mktemp)
xvfb-run -a mono "$runner" "${dlls[@]}" -noshadow -parallel none 2>&1 | tee "$out"
rc=${PIPESTATUS[0]}
read -r total errors failed skipped < <(sed -n '/=== TEST EXECUTION SUMMARY ===/,$p' "$out" \
  | grep -oE 'Total: +[0-9]+, Errors: +[0-9]+, Failed: +[0-9]+, Skipped: +[0-9]+' \
  | awk -F'[^0-9]+' '{t+=$2; e+=$3; f+=$4; s+=$5; n++} END {if (n) print t, e, f, s}')
if [ -n "${total:-}" ]; then
  echo "$((total - failed - skipped)) passed, $((failed + errors)) failed, $skipped skipped"
else
  echo "0 passed, 1 failed"; rc=1
fi
exit $rc
