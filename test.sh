#!/usr/bin/env bash
# Builds src/, stubs/ and tests/, then runs the tests under Mono with the xunit console runner.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build tests/Tests.vbproj -nologo -v q
cd tests/bin/Debug/net48
status=0
MONO_IOMAP=all mono xunit.console.exe Tests.dll "$@" | tee run.log || status=$?
# The closing line in the plain form: "N passed, N failed".
sed -nE 's/.*Total: ([0-9]+), Errors: ([0-9]+), Failed: ([0-9]+), Skipped: ([0-9]+).*/\1 \2 \3 \4/p' run.log |
  awk '{ printf "%d passed, %d failed\n", $1 - $2 - $3 - $4, $2 + $3 }'
exit $status
