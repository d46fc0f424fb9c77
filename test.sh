#!/bin/bash
# Builds the library and its tests, runs them under Mono; extra arguments go to the xunit console runner.
set -o pipefail
cd "$(dirname "$0")"
export LANG=en_US.ISO-8859-1 MONO_IOMAP=all
OUT=out/tests
rm -f "$OUT/EvreFen.Tests.dll"
dotnet build tests/EvreFen.Tests -c Release -o "$OUT" -nologo -v q 2>&1 | grep -E " error |rror\(s\)" | sort -u
[ -f "$OUT/EvreFen.Tests.dll" ] || { echo "0 passed, 1 failed"; exit 1; }
xvfb-run -a mono ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe "$OUT/EvreFen.Tests.dll" -parallel none -noshadow -noappdomain "$@" | tee "$OUT/test.log"
rc=$?
sed -nE 's/.*Total: ([0-9]+), Errors: ([0-9]+), Failed: ([0-9]+), Skipped: ([0-9]+).*/\1 \2 \3/p' "$OUT/test.log" | tail -1 | {
  read total errors failed; echo "$((total - failed)) passed, $((failed + errors)) failed"; }
exit $rc
