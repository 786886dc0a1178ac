#!/usr/bin/env bash
# The README's test command: builds the solution (the portal, the stand-ins and the tools the start
# uses) and runs the tests under Mono; the tests start the portal themselves (run-test/).
set -euo pipefail
root=$(cd "$(dirname "$0")/.." && pwd)
export MONO_IOMAP=all
dotnet build "$root/GALVENOArchive.sln" -nologo -v q
out=$(mktemp)
status=0
dotnet test "$root/GALVENOArchive.sln" -nologo --no-build | tee "$out" || status=$?
summary=$(grep -E "Failed: +[0-9]+, Passed: +[0-9]+" "$out" | tail -1 || true)
rm -f "$out"
if [ -n "$summary" ]; then
  failed=$(sed -E 's/.*Failed: +([0-9]+).*/\1/' <<<"$summary")
  passed=$(sed -E 's/.*Passed: +([0-9]+).*/\1/' <<<"$summary")
  echo "tests: $passed passed, $failed failed"
fi
exit $status
