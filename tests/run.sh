#!/usr/bin/env bash
# Builds the library, its stand-ins and the tests, then runs every test under Mono inside Xvfb.
set -euo pipefail
cd "$(dirname "$0")/.."
export MONO_IOMAP=all
for p in stubs/*/*.vbproj; do dotnet build "$p" -c Release -nologo -v q; done
dotnet build examples/OrderExample/OrderExample.vbproj -nologo -v q
dotnet build tests/JalvoLia.Tests.vbproj -nologo -v q
packages=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
xvfb-run -a mono "$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" tests/bin/Debug/net48/JalvoLia.Tests.dll -parallel none
