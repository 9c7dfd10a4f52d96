#!/usr/bin/env bash
# Starts the stand-ins, then the service under mono-service in its own folder:
#   ./start.sh [DATABASE_FILE]    (default run/lanmevan.db)
#   ./start.sh stop               ends the service and the stand-ins
# SCALES_DIR holds the model 0, 1 and 3 scales' folders (run/scales), and the model 2 stand-in
# listens on the addresses in MODEL2_SCALES (127.0.0.20).
set -euo pipefail
cd "$(dirname "$0")"
run=$PWD/run
out=$PWD/LanmeVan/src/bin/Debug/net48
if [ "${1:-}" = stop ]; then
    service=$(cat "$run/lanmevan.lock")
    kill "$service" || true
    # OnStop waits for the export threads, each of which may be in a read of up to 20 s.
    for i in $(seq 60); do kill -0 "$service" 2>/dev/null || break; sleep 0.5; done
    kill $(cat "$run"/*.pid) || true
    rm -f "$run"/*.pid
    exit 0
fi
mkdir -p "$run"
dotnet build LanmeVan.sln
gcc -shared -fPIC -o "$out/Dibalscop.dll" stubs/Dibalscop/Dibalscop.c
cp stubs/Model3/dbsapidemo.exe "$out/"
export PATH=$PWD/stubs/Model3:$PATH
export SCALES_DIR=${SCALES_DIR:-$run/scales}
mkdir -p "$SCALES_DIR"
dotnet stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll "${1:-$run/lanmevan.db}" > "$run/sqlserver.log" 2>&1 &
echo $! > "$run/sqlserver.pid"
for i in $(seq 100); do (echo > /dev/tcp/127.0.0.1/1433) 2>/dev/null && break; sleep 0.2; done
python3 stubs/Model2Scale/scale.py ${MODEL2_SCALES:-127.0.0.20} > "$run/model2.log" 2>&1 &
echo $! > "$run/model2.pid"
cd "$out"
MONO_IOMAP=all mono-service -l:"$run/lanmevan.lock" -d:"$out" LanmeVan.exe
echo "LanmeVan started; ./start.sh stop ends it"
