#!/usr/bin/env bash
# Stops what stubs/start.sh started.
root=$(cd "$(dirname "$0")/.." && pwd)
run=${ARCHIVE_RUN:-$root/run}
[ -f "$run/nginx/nginx.pid" ] && kill "$(cat "$run/nginx/nginx.pid")" 2>/dev/null
[ -f "$run/fastcgi.pid" ] && kill "$(cat "$run/fastcgi.pid")" 2>/dev/null
pkill -f "fastcgi-mono-server4.exe /applications=/:$root/src" 2>/dev/null
for s in "$root"/stubs/hosts/*.sh; do bash "$s" "$run" stop; done
exit 0
