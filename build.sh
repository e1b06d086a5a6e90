#!/usr/bin/env bash
# Builds every part and runs all tests under Mono: ./build.sh
set -euo pipefail
cd "$(dirname "$0")"
gcc -shared -fPIC -O2 -o stubs/modemlines.so stubs/modemlines.c -ldl
dotnet build ValtaTro.sln -c Release
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
results=$(mktemp)
status=0
# The libraries open the terminal stand-in's pseudo-terminal, which needs the modem-line preload.
MONO_IOMAP=all LD_PRELOAD="$PWD/stubs/modemlines.so" mono "$runner" \
  tests/ECR.Tests/bin/Release/net48/ECR.Tests.dll tests/Service.Tests/bin/Release/net48/Service.Tests.dll \
  -xml "$results" || status=$?
echo "$(grep -o 'result="Pass"' "$results" | wc -l) passed, $(grep -o 'result="Fail"' "$results" | wc -l) failed"
rm -f "$results"
exit $status
