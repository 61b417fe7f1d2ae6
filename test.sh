#!/bin/bash
# Builds the service, its stand-ins and the tests, then runs the tests (they start their own instance with start.sh
# on ports 18080-18082; JK_TEST_PORT moves them). Arguments go to the xunit runner, e.g. -class NAME.
# Ends with a line "N passed, N failed".
set -e
cd "$(dirname "$0")"
flock /tmp/jk_build.lock dotnet build src/JKAPIOptima.vbproj -v q -nologo
flock /tmp/jk_build.lock dotnet build stubs/SqlServer/SqlServer.vbproj -v q -nologo
flock /tmp/jk_build.lock dotnet build tests/JKAPIOptima.Tests/JKAPIOptima.Tests.vbproj -v q -nologo
LOG=/tmp/jk_testy_${JK_TEST_PORT:-18080}.log
RUNNER=$(ls -d ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
set +e
mono "$RUNNER" tests/JKAPIOptima.Tests/bin/JKAPIOptima.Tests.dll -noshadow -parallel none "$@" | tee $LOG
rc=${PIPESTATUS[0]}
set -e
total=$(grep -o 'Total: [0-9]*' $LOG | tail -1 | grep -o '[0-9]*')
failed=$(grep -o 'Failed: [0-9]*' $LOG | tail -1 | grep -o '[0-9]*')
errors=$(grep -o 'Errors: [0-9]*' $LOG | tail -1 | grep -o '[0-9]*')
skipped=$(grep -o 'Skipped: [0-9]*' $LOG | tail -1 | grep -o '[0-9]*')
failed=$(( ${failed:-0} + ${errors:-0} ))
echo "$(( ${total:-0} - failed - ${skipped:-0} )) passed, $failed failed"
exit $rc
