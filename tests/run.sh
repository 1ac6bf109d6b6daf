#!/bin/bash
# Builds the program and its tests, and runs the tests with NUnit's console runner under Xvfb.
set -eu
cd "$(dirname "$0")/.."
dotnet build tests/Diffusion3D.Tests.vbproj -nologo -v q
packages=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
result=tests/bin/TestResult.xml
rc=0
xvfb-run -a mono "$packages/nunit.consolerunner/3.16.3/tools/nunit3-console.exe" \
    tests/bin/Debug/net48/Diffusion3D.Tests.dll --result="$result" || rc=$?
passed=$(grep -o '<test-run [^>]*' "$result" | grep -o ' passed="[0-9]*"' | grep -o '[0-9]*')
failed=$(grep -o '<test-run [^>]*' "$result" | grep -o ' failed="[0-9]*"' | grep -o '[0-9]*')
echo "Tests: $passed passed, $failed failed"
exit $rc
