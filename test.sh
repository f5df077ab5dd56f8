#!/usr/bin/env bash
# Builds everything, starts the services on a fresh database, runs the VB tests in tests/ and stops the services.
set -eu
cd "$(dirname "$0")"
export GM62_DB="$(mktemp -d)/GM62.db"
dotnet build tests -nologo -v q
bash start.sh & servicios=$!
trap 'estado=$?; kill $servicios 2>/dev/null; wait $servicios || true; exit $estado' EXIT
until curl -sf -o /dev/null http://127.0.0.1:8080/GMADMINISTRATIVOWS.asmx; do
    kill -0 $servicios 2>/dev/null || exit 1
    sleep 1
done
dotnet test tests --no-build -nologo
