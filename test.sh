#!/bin/bash
# Builds LorleNo and its stand-ins and runs the tests; the tests start the site themselves
# through start.sh on a fresh data folder, so nothing else may hold ports 8080, 9000, 1433, 25.
cd "$(dirname "$0")"
dotnet build src/LorleNo.vbproj -nologo -v q || exit 1
dotnet test tests/LorleNo.Tests -nologo --logger "console;verbosity=normal" 2>&1 | tee .test.log
status=${PIPESTATUS[0]}
passed=$(sed -n 's/^ *Passed: *\([0-9]*\)$/\1/p' .test.log | tail -n 1)
failed=$(sed -n 's/^ *Failed: *\([0-9]*\)$/\1/p' .test.log | tail -n 1)
echo "Tests: ${passed:-0} passed, ${failed:-0} failed"
exit $status
