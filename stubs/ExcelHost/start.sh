#!/usr/bin/env bash
# Starts the SQL Server stand-in (schema, procedures and seed of database/) on 127.0.0.1, then the
# SoldeLio add-in in its Excel stand-in (under Xvfb when there is no display).
set -e
cd "$(dirname "$0")/../.."
dotnet build velvatix.sln -nologo -v q -c Release
port=${VELVATIX_SQL_PORT:-14330}
mono stubs/SqlServer/bin/Release/net48/SqlServerStandIn.exe --port "$port" \
  --init database/schema.sql --init database/procedures.sql --init database/seed.sql &
server=$!
trap 'kill $server' EXIT
sleep 3
export VELVATIX_CONNECTION="Data Source=127.0.0.1,$port;Initial Catalog=LANLETEC;User ID=velvatix;Password=velvatix"
export MONO_IOMAP=all
run=(mono stubs/ExcelHost/bin/Release/net48/ExcelHost.exe "$PWD/SoldeLio/bin/Release/net48/SoldeLio.dll" "$@")
if [ -z "$DISPLAY" ]; then xvfb-run -a "${run[@]}"; else "${run[@]}"; fi
