#!/usr/bin/env bash
# Builds every project of the solution and runs every test project under Mono with xunit.runner.console.
# Ends with the line "N passed, N failed"; exits non-zero when a test fails or the build breaks.
set -u
cd "$(dirname "$0")"
dotnet build Valtatia.slnx -nologo -v q -clp:ErrorsOnly || exit 1
RUNNER=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
mkdir -p TestResults
passed=0; failed=0; rc=0
bash stubs/SqlServerStandIn/start.sh || exit 1
for dll in tests/*/bin/Debug/*.Tests.dll; do
  name=$(basename "$dll" .dll)
  mono "$RUNNER" "$dll" -noshadow -parallel none -xml "TestResults/$name.xml" || rc=1
  p=$(grep -o '<assembly [^>]*' "TestResults/$name.xml" | grep -o ' passed="[0-9]*"' | grep -o '[0-9]*')
  f=$(grep -o '<assembly [^>]*' "TestResults/$name.xml" | grep -o ' failed="[0-9]*"' | grep -o '[0-9]*')
  passed=$((passed + ${p:-0})); failed=$((failed + ${f:-0}))
done
echo "$passed passed, $failed failed"
[ "$failed" -eq 0 ] && [ "$rc" -eq 0 ]
