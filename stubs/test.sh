#!/usr/bin/env bash
# The README's test command: builds the solution and runs the tests under Mono.
set -euo pipefail
root=$(cd "$(dirname "$0")/.." && pwd)
export MONO_IOMAP=all
dotnet test "$root/GALVENOArchive.sln" -nologo
