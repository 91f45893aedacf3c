#!/usr/bin/env bash
# Builds, creates the shop's database from its schema when it is missing, and serves the web application
# (001_UI/src) through nginx and fastcgi-mono-server4 on 127.0.0.1. PORT (default 8080) and FASTCGI_PORT
# (default 9000) choose the ports; RUN (default /tmp/proofs-host) holds logs, pids and the vbnc shim; WEB
# (default 001_UI/src) is the web root served.
set -euo pipefail
root=$(cd "$(dirname "$0")/.." && pwd)
PORT=${PORT:-8080}; FASTCGI_PORT=${FASTCGI_PORT:-9000}; RUN=${RUN:-/tmp/proofs-host}
web=${WEB:-$root/001_UI/src}
[ "${NO_BUILD:-}" = 1 ] || dotnet build "$root/ProofsAndAlgorithms.slnx" -nologo -v q >/dev/null
[ -f "$web/App_Data/Shop.db" ] || mono "$root/stubs/SqlServer/bin/Debug/net48/SqlServerStandIn.exe" "$web/App_Data/Shop.db" "$web/App_Data/Schema.sql"
bash "$root/host/stop.sh" >/dev/null 2>&1 || true
mkdir -p "$RUN/shim"
# Mono compiles each page's markup through a program named vbnc, which Debian lacks: the SDK's VB compiler.
sdk=$(dotnet --list-sdks | tail -1 | sed 's/^\([^ ]*\) \[\(.*\)\]$/\2\/\1/')
printf '#!/bin/sh\nexec dotnet "%s/Roslyn/bincore/vbc.dll" -sdkpath:/usr/lib/mono/4.5 "$@"\n' "$sdk" > "$RUN/shim/vbnc"
chmod +x "$RUN/shim/vbnc"
sed -e "s#@RUN@#$RUN#g" -e "s#@PORT@#$PORT#g" -e "s#@FASTCGI_PORT@#$FASTCGI_PORT#g" "$root/host/nginx.conf" > "$RUN/nginx.conf"
controls="$root/004_BRALEVOHelpersWebControls/example"
PATH="$RUN/shim:$PATH" MONO_IOMAP=all nohup fastcgi-mono-server4 "/applications=/:$web,/controls:$controls" "/socket=tcp:127.0.0.1:$FASTCGI_PORT" >"$RUN/fastcgi.log" 2>&1 &
echo $! > "$RUN/fastcgi.pid"
nginx -p "$RUN" -c "$RUN/nginx.conf"
echo "http://127.0.0.1:$PORT/ (and the web controls example: http://127.0.0.1:$PORT/controls/)"
