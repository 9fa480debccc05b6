#!/usr/bin/env bash
# Builds both services and the SQL Server stand-in, and runs all tests: ./build.sh
# The tests' ledgers live on a stand-in of their own, on the port after SQLSTUB_PORT, started here.
set -euo pipefail
cd "$(dirname "$0")"
source settings.env
export MONO_IOMAP=all SQLSTUB_PORT=$((SQLSTUB_PORT + 1)) SQLSTUB_DATA="$PWD/$RUN_DIR/test-ledgers"

dotnet build -nologo -v q EvveLioWebService/src/App.vbproj
dotnet build -nologo -v q stubs/SqlServer/SqlServerStandIn.csproj
rm -rf "$SQLSTUB_DATA"
mkdir -p "$SQLSTUB_DATA"
dotnet stubs/SqlServer/bin/Debug/net10.0/SqlServerStandIn.dll > "$PWD/$RUN_DIR/test-sqlserver.log" 2>&1 &
stub=$!
trap 'kill $stub' EXIT
for _ in $(seq 50); do (exec 3<>"/dev/tcp/127.0.0.1/$SQLSTUB_PORT") 2>/dev/null && break; sleep 0.2; done

dotnet test -nologo EvveLioNowClientWebService/tests
dotnet test -nologo EvveLioWebService/tests
