#!/usr/bin/env bash
# Installs what is missing, builds, and starts the SQL Server stand-in, fastcgi-mono-server4 and
# nginx in the background; returns once http://127.0.0.1:8080/ answers. Run again, it first
# stops what its earlier run started.
set -e
cd "$(dirname "$0")"
paquetes="mono-complete mono-fastcgi-server4 nginx-light libsqlite3-0 libreoffice-writer-nogui poppler-utils"
if ! dpkg -s $paquetes >/dev/null 2>&1; then
    apt-get update -q
    DEBIAN_FRONTEND=noninteractive apt-get install -y -q $paquetes
fi
mkdir -p .run/tmp
for f in .run/*.pid; do
    [ -f "$f" ] && kill "$(cat "$f")" 2>/dev/null || true
    rm -f "$f"
done
sleep 1
dotnet build -nologo -v q stubs/SqlServer/SqlServer.vbproj
dotnet build -nologo -v q src/App.vbproj
nohup mono stubs/SqlServer/bin/SqlServer.exe src/App_Data/App.db src/App_Data/schema.sql >.run/sqlserver.log 2>&1 &
echo $! >.run/sqlserver.pid
nohup fastcgi-mono-server4 /applications=/:"$PWD/src" /socket=tcp:127.0.0.1:9000 >.run/fastcgi.log 2>&1 &
echo $! >.run/fastcgi.pid
nginx -p "$PWD" -c "$PWD/nginx.conf"
for i in $(seq 1 120); do
    codigo=$(curl -s -o /dev/null -w '%{http_code}' http://127.0.0.1:8080/WFSGExcel.aspx || true)
    [ "$codigo" = 200 ] && { echo "started: http://127.0.0.1:8080/"; exit 0; }
    sleep 1
done
echo "the site did not answer; see .run/*.log" >&2
exit 1
