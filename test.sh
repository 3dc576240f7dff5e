#!/usr/bin/env bash
# Builds every project of the solution and runs every test project under Mono with xunit.runner.console.
# The tests run on a SQL Server stand-in of their own, on a fresh temporary data folder, which test.sh starts,
# stops and removes; it refuses to run while another one runs.
# Ends with the line "N passed, N failed"; exits non-zero when a test fails or the build breaks.
set -u
cd "$(dirname "$0")"
if (exec 3<>/dev/tcp/127.0.0.1/54330) 2>/dev/null || (exec 3<>/dev/tcp/127.0.0.1/14330) 2>/dev/null; then
  echo "A SQL Server stand-in already runs on 127.0.0.1:54330/14330; the tests would write into its databases." >&2
  echo "Stop it first: STANDIN_DATA=<its data folder, default /tmp/sqlserverstandin> bash stubs/SqlServerStandIn/stop.sh" >&2
  exit 1
fi
dotnet build Valtatia.slnx -nologo -v q -clp:ErrorsOnly || exit 1
RUNNER=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
mkdir -p TestResults
passed=0; failed=0; rc=0
export STANDIN_DATA=$(mktemp -d /tmp/sqlserverstandin-test.XXXXXX)
trap 'bash stubs/SqlServerStandIn/stop.sh; rm -rf "$STANDIN_DATA"' EXIT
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
