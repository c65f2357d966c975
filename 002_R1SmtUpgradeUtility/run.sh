#!/usr/bin/env bash
# Starts R1SmtUpgradeUtility with what it needs: builds it (with the face-engine stand-in), brings
# up the database and the SQL Server stand-in on the .ini's DBServer, then runs the program from
# its output folder, which holds the .ini. Needs a display ($DISPLAY, e.g. Xvfb).
set -eu
cd "$(dirname "$0")/.."
dotnet build BackEnd.slnx -nologo -v q -clp:"ErrorsOnly;NoSummary"
bash 002_R1SmtUpgradeUtility/db/start.sh
export ODBCINI="$PWD/002_R1SmtUpgradeUtility/db/odbc.ini" MONO_IOMAP=all
folder=002_R1SmtUpgradeUtility/src/bin/Debug/net48
server=$(sed -n 's/^DBServer=\([^,\r]*\).*/\1/p' "$folder/R1SmtUpgradeUtility.ini")
mono stubs/SqlServerStandIn/bin/Debug/net48/SqlServerStandIn.exe "${server:-localhost}" MugshotStore &
trap 'kill $! 2>/dev/null' EXIT
cd "$folder"
mono R1SmtUpgradeUtility.exe
