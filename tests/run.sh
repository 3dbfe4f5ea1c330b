#!/bin/sh
# Builds the wizard and its tests, then runs the tests under Mono (and Xvfb, for the form).
set -e
cd "$(dirname "$0")/.."
dotnet build tests/DatabaseWizard.Tests.vbproj -c Release -nologo -v q
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe"
result="$(mktemp)"
status=0
MONO_IOMAP=all xvfb-run -a mono "$runner" tests/bin/Release/net48/DatabaseWizard.Tests.dll -noshadow -xml "$result" || status=$?
python3 -c "import sys,xml.etree.ElementTree as t;a=t.parse(sys.argv[1]).getroot().find('assembly');print(a.get('passed'),'passed,',int(a.get('failed'))+int(a.get('errors')),'failed')" "$result" || status=1
rm -f "$result"
exit $status
