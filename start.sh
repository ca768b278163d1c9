#!/usr/bin/env bash
# Builds the example site and starts on 127.0.0.1, with a new database, the SQL Server stand-in
# (its port from the connection string in example/Web.config), fastcgi-mono-server4 and nginx.
# "start.sh stop" stops them.
set -e
cd "$(dirname "$0")"
run=/tmp/trlbatch
port=$(grep -o '127.0.0.1,[0-9]*' example/Web.config | cut -d, -f2)
pkill -f 'SqlServer.exe|fastcgi-mono-server4' || true
nginx -p "$PWD/example" -c nginx.conf -g "pid $run/nginx.pid;" -s stop 2>/dev/null || true
[ "$1" = stop ] && exit
rm -rf "$run" && mkdir -p "$run"
dotnet build example/Example.vbproj -nologo -v q
dotnet build stubs/SqlServer/SqlServer.vbproj -nologo -v q -o "$run/sqlserver"
nohup mono "$run/sqlserver/SqlServer.exe" "$port" "$run/trlbatch.db" src/schema.sql > "$run/sqlserver.log" 2>&1 &
nohup fastcgi-mono-server4 --applications=/:"$PWD/example" --socket=tcp:127.0.0.1:9000 > "$run/fastcgi.log" 2>&1 &
nginx -p "$PWD/example" -c nginx.conf -g "pid $run/nginx.pid; error_log $run/nginx.log;"
for i in $(seq 60); do curl -sf -o /dev/null http://127.0.0.1:8080/Default.aspx && break; sleep 2; done
echo "The example page: http://127.0.0.1:8080/Default.aspx"
