#!/bin/bash
# Builds everything and runs the tests of both parts; ends with the line "N passed, N failed".
set -o pipefail
root=$(cd "$(dirname "$0")" && pwd)
cd "$root"
./build.sh || exit 1
log=$(mktemp)
status=0
for project in 002_DrameTecCalendar/tests 001_GARTANO/tests; do
  dotnet test "$project" -nologo 2>&1 | tee -a "$log" || status=1
done
passed=$(sed -n 's/.*Passed: *\([0-9]*\).*/\1/p' "$log" | awk '{s+=$1} END {print s+0}')
failed=$(sed -n 's/.*Failed: *\([0-9]*\),.*/\1/p' "$log" | awk '{s+=$1} END {print s+0}')
rm -f "$log"
echo "$passed passed, $failed failed"
exit $status
