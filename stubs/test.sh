#!/usr/bin/env bash
# The README's test command: builds the solution (the portal, the stand-ins and the tools the start
# uses) and runs the tests under Mono; the tests start the portal themselves (run-test/).
set -euo pipefail
root=$(cd "$(dirname "$0")/.." && pwd)
export MONO_IOMAP=all
dotnet build "$root/GALVENOArchive.sln" -nologo -v q
dotnet test "$root/GALVENOArchive.sln" -nologo --no-build
