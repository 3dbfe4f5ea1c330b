#!/bin/bash
# Builds the wizard, its tests and the SQL Server stand-in, starts the stand-in where nothing listens
# on its port yet (PostgreSQL must be running, see README), then runs the tests under Mono and Xvfb.
set -e
cd "$(dirname "$0")/.."
dotnet build tests/DatabaseWizard.Tests.vbproj -c Release -nologo -v q
dotnet build stubs/SqlServer/SqlServerStandIn.vbproj -c Release -nologo -v q
standin=""
if ! (echo > /dev/tcp/127.0.0.1/1433) 2>/dev/null; then
    mono stubs/SqlServer/bin/Release/net48/SqlServerStandIn.exe > /tmp/sqlserver-standin.log 2>&1 &
    standin=$!
    trap 'kill $standin 2>/dev/null' EXIT
    for i in $(seq 50); do (echo > /dev/tcp/127.0.0.1/1433) 2>/dev/null && break; sleep 0.2; done
fi
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe"
result="$(mktemp)"
status=0
MONO_IOMAP=all xvfb-run -a mono "$runner" tests/bin/Release/net48/DatabaseWizard.Tests.dll -noshadow -xml "$result" || status=$?
python3 -c "import sys,xml.etree.ElementTree as t;a=t.parse(sys.argv[1]).getroot().find('assembly');print(a.get('passed'),'passed,',int(a.get('failed'))+int(a.get('errors')),'failed')" "$result" || status=1
rm -f "$result"
exit $status
