#!/usr/bin/env bash
# Builds the whole solution, then runs every test under Mono with NUnit's console runner.
# Closes with the line "N passed, N failed"; exits non-zero when a test fails.
set -euo pipefail
cd "$(dirname "$0")/.."
dotnet build ProofsAndAlgorithms.slnx -nologo -v q
packages=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
out=tests/bin/Debug/net48
set +e
mono "$packages/nunit.consolerunner/3.16.3/tools/nunit3-console.exe" "$out/Tests.dll" --noheader --work="$out" --result=TestResult.xml "$@"
set -e
passed=$(grep -o 'passed="[0-9]*"' "$out/TestResult.xml" | head -1 | tr -dc 0-9)
failed=$(grep -o 'failed="[0-9]*"' "$out/TestResult.xml" | head -1 | tr -dc 0-9)
echo "$passed passed, $failed failed"
[ "$failed" = 0 ] && [ "$passed" -gt 0 ]
