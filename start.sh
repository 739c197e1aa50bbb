#!/usr/bin/env bash
# Builds Site Sweeper and the SQL Server stand-in, starts the stand-in (unless one already
# listens on its port) and then the program, under Mono. Settings: see README.md.
set -e
cd "$(dirname "$0")"
export SITESWEEP_WMI_ROOT="${SITESWEEP_WMI_ROOT:-$PWD/data/wmi}"
export SITESWEEP_SQL_DATA="${SITESWEEP_SQL_DATA:-$PWD/data/sql}"
export SITESWEEP_SQL_PORT="${SITESWEEP_SQL_PORT:-1433}"
export SITESWEEP_SQL_LOGINS="${SITESWEEP_SQL_LOGINS:-sa:sa}"
dotnet build -nologo -v q src/SiteSweep.vbproj >/dev/null
dotnet build -nologo -v q stubs/SqlServer/SqlServerStandIn.vbproj >/dev/null
mkdir -p "$SITESWEEP_WMI_ROOT" "$SITESWEEP_SQL_DATA"
if ! (exec 3<>"/dev/tcp/localhost/$SITESWEEP_SQL_PORT") 2>/dev/null; then
  mono stubs/SqlServer/bin/Debug/net48/SqlServerStandIn.exe &
  trap 'kill $! 2>/dev/null' EXIT
  sleep 1
fi
mono src/bin/Debug/net48/SiteSweep.exe
