#!/usr/bin/env bash
# Builds everything and runs all tests: brings up the database and the stand-ins they use, then
# runs the xunit console under mono. Needs a display ($DISPLAY, e.g. Xvfb).
set -eu
cd "$(dirname "$0")/.."
dotnet build BackEnd.slnx -nologo -v q -clp:"ErrorsOnly;NoSummary"
bash 002_R1SmtUpgradeUtility/db/start.sh
export ODBCINI="$PWD/002_R1SmtUpgradeUtility/db/odbc.ini" MONO_IOMAP=all
mono stubs/SqlServerStandIn/bin/Debug/net48/SqlServerStandIn.exe localhost MugshotStore >/dev/null 2>&1 &
trap 'kill $! 2>/dev/null' EXIT
sleep 1
packages=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
timeout 600 mono "$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" tests/bin/Debug/net48/BackEnd.Tests.dll -noshadow -appdomains denied "$@" | tee /tmp/backend-tests.log
summary=$(grep -oE 'Total: [0-9]+, Errors: [0-9]+, Failed: [0-9]+' /tmp/backend-tests.log | tail -1)
total=$(echo "$summary" | sed -E 's/Total: ([0-9]+).*/\1/'); failed=$(echo "$summary" | sed -E 's/.*Failed: ([0-9]+)/\1/')
echo "$((total - failed)) passed, $failed failed"
[ "$failed" = 0 ]
