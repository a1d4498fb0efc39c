#!/usr/bin/env bash
# Starts the web back end on 127.0.0.1:PORT (default 8080): the stand-in database (stubs/MVServer),
# fastcgi-mono-server4 for / = 001_QualeTo/src, and nginx. It builds nothing (run `dotnet build
# Backend.sln` first) and stops what it started when it is stopped.
set -euo pipefail
port=${1:-8080}
here=$(cd "$(dirname "$0")" && pwd)
repo=$(dirname "$here")
run=$(mktemp -d /tmp/qualeto-site.XXXXXX)
pids=()
stop() { kill "${pids[@]}" 2>/dev/null || true; wait 2>/dev/null || true; rm -rf "$run"; }
trap stop EXIT
trap 'exit 0' INT TERM
export MONO_IOMAP=all
mono "$repo/stubs/MVServer/bin/Debug/net48/MVServer.exe" & pids+=($!)
fastcgi-mono-server4 /applications=/:"$here/src" /socket=unix /filename="$run/fastcgi.sock" /printlog=False & pids+=($!)
sed -e "s|@PORT@|$port|g" -e "s|@ROOT@|$here/src|g" -e "s|@RUN@|$run|g" "$here/nginx.conf" > "$run/nginx.conf"
nginx -c "$run/nginx.conf" & pids+=($!)
echo "site on http://127.0.0.1:$port/calmezo.aspx?ac=onsys"
wait
