#!/usr/bin/env bash
# Builds and starts the example on 127.0.0.1: the SQL Server stand-in on seed.sql, fastcgi-mono-server4 and
# nginx. Prints the page's address; Ctrl+C stops them all.
set -euo pipefail
site=$(cd "$(dirname "$0")" && pwd)
top=$(dirname "$site")
port=8031 fcgi=9031 sql=14333
dotnet build "$top/iControls.slnx" -v quiet -nologo
run=$(mktemp -d)
mkdir -p "$site/logs"
sed "s|@RUN@|$run|g; s|@SRC@|$top/src|g; s|@SITE@|$site|g; s|@PORT@|$port|g; s|@FCGI@|$fcgi|g" "$site/nginx.conf" > "$run/nginx.conf"
pids=()
trap 'kill "${pids[@]}" 2>/dev/null; wait; rm -rf "$run"' EXIT
trap 'exit 0' INT TERM
dotnet "$top/stubs/SqlServerStandIn/bin/Debug/net10.0/SqlServerStandIn.dll" $sql "$site/seed.sql" & pids+=($!)
(cd "$site" && MONO_IOMAP=all exec fastcgi-mono-server4 /applications=/:"$site"/ /socket=tcp:127.0.0.1:$fcgi) & pids+=($!)
nginx -c "$run/nginx.conf" 2>/dev/null & pids+=($!)
for _ in $(seq 100); do (exec 3<>/dev/tcp/127.0.0.1/$port) 2>/dev/null && break; sleep 0.2; done
echo "iControls example: http://127.0.0.1:$port/Default.aspx"
wait
