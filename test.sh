#!/usr/bin/env bash
# Starts the site (./start.sh), then runs the tests against it.
set -e
cd "$(dirname "$0")"
./start.sh
set +e
dotnet test tests/App.Tests 2>&1 | tee .run/test.log
estado=${PIPESTATUS[0]}
sed -n 's/.*Failed: *\([0-9]*\), Passed: *\([0-9]*\),.*/tests: \2 passed, \1 failed/p' .run/test.log
exit $estado
