#!/usr/bin/env bash
# Builds both parts, their tests and the coredll stand-in, then runs every test under Mono,
# in a virtual display for Windows Forms.
set -euo pipefail
cd "$(dirname "$0")"
gcc -shared -fPIC -o stubs/coredll/libcoredll.so stubs/coredll/coredll.c
dotnet build -nologo -v q 001_Audio/tests/AppTests.vbproj
dotnet build -nologo -v q 002_SymeFen/tests/SymeFenTests.csproj
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
export LD_LIBRARY_PATH="$PWD/stubs/coredll${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}" COREDLL_LOG=/dev/null
rm -f test-results.xml
status=0
xvfb-run -a mono "$runner" 001_Audio/tests/bin/Debug/net48/AppTests.dll 002_SymeFen/tests/bin/Debug/net48/SymeFenTests.dll \
  -xml test-results.xml || status=$?
# The plain closing line, summed over both assemblies.
assemblies=$(grep -o '<assembly [^>]*' test-results.xml 2>/dev/null || true)
sum() { echo "$assemblies" | grep -o " $1=\"[0-9]*\"" | tr -dc '0-9\n' | awk '{ s += $1 } END { print s + 0 }'; }
echo "$(sum passed) passed, $(( $(sum failed) + $(sum errors) )) failed"
exit $status
