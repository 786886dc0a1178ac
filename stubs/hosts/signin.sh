#!/usr/bin/env bash
# Starts (or with "stop", stops) the Microsoft sign-in stand-in on 127.0.0.1:8090 (stubs/MicrosoftSignIn).
run=${1:?run folder}
root=$(cd "$(dirname "$0")/../.." && pwd)
mkdir -p "$run/signin"
pid="$run/signin/pid"
if [ "${2:-}" = stop ]; then
  [ -f "$pid" ] && kill "$(cat "$pid")" 2>/dev/null; rm -f "$pid"; exit 0
fi
[ -f "$pid" ] && kill -0 "$(cat "$pid")" 2>/dev/null && exit 0
nohup mono "$root/stubs/MicrosoftSignIn/bin/Debug/net48/MicrosoftSignIn.exe" http://127.0.0.1:8090/ archive-portal-secret \
  > "$run/signin/signin.log" 2>&1 &
echo $! > "$pid"
