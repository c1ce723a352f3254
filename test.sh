#!/usr/bin/env bash
# Builds every part, stand-in and test project (Suite.sln), then runs all the tests under Mono on a virtual display.
# Ends with the runners' summaries added up as one line: "N passed, N failed".
set -uo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build Suite.sln -nologo -v q -clp:ErrorsOnly || { echo "build failed"; exit 2; }
for setup in stubs/*/setup.sh; do [ -f "$setup" ] && { bash "$setup" || { echo "$setup failed"; exit 2; }; }; done
for env in stubs/*/env.sh; do [ -f "$env" ] && source "$env"; done
export runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
mapfile -t dlls < <(ls tests/*/bin/Debug/net48/*.Tests.dll)
out=$(mktemp)
# Each test assembly runs in its own runner, bounded in time. Mono can crash or hang while it unloads a test domain after
# the tests have run; a runner that ends without its summary is run once more. The display does not reset when its last
# client leaves (-noreset): a runner that connects during that reset could not open it.
xvfb-run -a -s "-screen 0 1280x1024x24 -noreset" bash -c '
  for dll in "$@"; do
    for try in 1 2; do
      timeout 300 mono "$runner" "$dll" -noshadow -parallel none > "$dll.log" 2>&1
      grep -qE "Total: +[0-9]+" "$dll.log" && break
    done
    cat "$dll.log"
  done' _ "${dlls[@]}" 2>&1 | tee "$out"
read -r total errors failed skipped runs < <(grep -oE 'Total: +[0-9]+, Errors: +[0-9]+, Failed: +[0-9]+, Skipped: +[0-9]+' "$out" \
  | awk -F'[^0-9]+' '{t+=$2; e+=$3; f+=$4; s+=$5; n++} END {print t+0, e+0, f+0, s+0, n+0}')
missing=$((${#dlls[@]} - runs))    # an assembly with no summary counts as one failure
echo "$((total - failed - skipped)) passed, $((failed + errors + missing)) failed, $skipped skipped"
[ $((failed + errors + missing)) -eq 0 ] && [ "$runs" -gt 0 ]
