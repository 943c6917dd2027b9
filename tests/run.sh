#!/usr/bin/env bash
# Builds the library, its stand-ins and the tests, then runs every test under Mono inside Xvfb.
set -euo pipefail
cd "$(dirname "$0")/.."
export MONO_IOMAP=all
for p in stubs/*/*.vbproj; do dotnet build "$p" -c Release -nologo -v q; done
dotnet build examples/OrderExample/OrderExample.vbproj -nologo -v q
dotnet build tests/JalvoLia.Tests.vbproj -nologo -v q
packages=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
log=$(mktemp)
rc=0
xvfb-run -a mono "$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" tests/bin/Debug/net48/JalvoLia.Tests.dll -parallel none | tee "$log" || rc=$?
# The runner's totals as the plain closing line: N passed, N failed, N skipped.
sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\), Skipped: \([0-9]*\).*/\1 \2 \3 \4/p' "$log" | tail -1 |
    { read -r total errors failed skipped; echo "$((total - errors - failed - skipped)) passed, $((errors + failed)) failed, $skipped skipped"; }
rm -f "$log"
exit $rc
