#!/bin/bash
# Builds the whole solution, then runs every test project under tests/ with the xunit console runner on Mono.
set -e
cd "$(dirname "$0")"
export MONO_IOMAP=all
# Mono can hang unloading a test assembly's AppDomain (its timer thread aborted mid-sort); the runner's exit ends them all.
export MONO_NO_UNLOAD=1
dotnet build LANTAVIA.sln -c Release -nologo -v q
RUNNER="$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe"
TESTS=$(ls tests/*/bin/Release/net48/*.Tests.dll 2>/dev/null || true)
if [ -z "$TESTS" ]; then echo "no test project built yet"; exit 0; fi
set +e
OUT=$(mktemp)
xvfb-run -a mono "$RUNNER" $TESTS -parallel none -noshadow | tee "$OUT"
RC=${PIPESTATUS[0]}
# The plain closing line: totals over every test assembly.
grep -oE "Total: +[0-9]+, Errors: +[0-9]+, Failed: +[0-9]+" "$OUT" | awk -F'[:,] *' '{t+=$2; e+=$4; f+=$6} END {printf "%d passed, %d failed\n", t-e-f, e+f}'
rm -f "$OUT"
exit $RC
