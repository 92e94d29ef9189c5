#!/bin/bash
# Builds the program and its tests, and runs the tests under Mono against the stand-ins of stubs/.
set -e
cd "$(dirname "$0")"
dotnet build tests -nologo -v q -clp:ErrorsOnly
. stubs/standins.sh 3
status=0
timeout 1200 mono ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe \
    tests/bin/Debug/net48/SentryApplicationProgrammer.Tests.dll | tee stubs/xunit.log || status=$?
sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\), Skipped: \([0-9]*\).*/\1 \2 \3 \4/p' stubs/xunit.log |
    while read -r total errors failed skipped; do
        echo "$((total - errors - failed - skipped)) passed, $((errors + failed)) failed, $skipped skipped"
    done
exit $status
