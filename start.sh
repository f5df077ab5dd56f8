#!/usr/bin/env bash
# Builds the service and the SQL Server stand-in, then runs the stand-in (127.0.0.1:1433, database $GM62_DB),
# fastcgi-mono-server4 and nginx in the foreground: http://127.0.0.1:8080/GMADMINISTRATIVOWS.asmx
# Ctrl-C (or SIGTERM) stops all three.
set -eu
cd "$(dirname "$0")"
export GM62_DB="${GM62_DB:-.data/GM62.db}"
dotnet build src/lanlato.vbproj -nologo -v q
dotnet build stubs/GM62Stub.vbproj -nologo -v q
mkdir -p .data/nginx "$(dirname "$GM62_DB")"
trap 'kill $(jobs -p) 2>/dev/null; wait' EXIT
trap 'exit 130' INT TERM
dotnet stubs/bin/Debug/net10.0/GM62Stub.dll "$GM62_DB" src/App_Data/GM62.sql &
fastcgi-mono-server4 /applications=/:"$PWD/src" /socket=tcp:127.0.0.1:9000 &
nginx -p "$PWD/" -c host/nginx.conf -e stderr &
wait -n
