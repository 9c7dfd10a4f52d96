#!/usr/bin/env bash
# Builds everything and runs every test (the README's test command), with the SQL Server
# stand-in on 127.0.0.1,1433 over a new database and the scales' stand-ins in a new folder.
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build LanmeVan.sln
work=$(mktemp -d)
gcc -shared -fPIC -o LanmeVan/tests/bin/Debug/net48/Dibalscop.dll stubs/Dibalscop/Dibalscop.c
cp stubs/Model3/dbsapidemo.exe LanmeVan/tests/bin/Debug/net48/
export PATH=$PWD/stubs/Model3:$PATH
export SCALES_DIR=$work/scales
mkdir -p "$SCALES_DIR"
dotnet stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll "$work/test.db" > "$work/sql.log" 2>&1 &
sql=$!
trap 'kill $sql; rm -rf "$work"' EXIT
for i in $(seq 100); do (echo > /dev/tcp/127.0.0.1/1433) 2>/dev/null && break; sleep 0.2; done
dotnet test LanmeVan.sln --no-build
