#!/bin/bash
# Builds every project (Wasp, stand-in, application, example plug-ins, host, tests) and runs the xunit tests under Mono.
set -e
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build examples/ExamplePlugIns/ExamplePlugIns.vbproj -nologo -v q
dotnet build tests/Tests.vbproj -nologo -v q
dotnet build 003_WeltavelWebServerASP/src/WeltavelWebServerASP.vbproj -nologo -v q
# A test port of its own also moves the stand-in's reporting server, so that several runs can share a machine.
if [ -n "$WELTAVEL_TEST_PORT" ]; then
    sed -i "s/\"ReportingServerPort\" value=\"[0-9]*\"/\"ReportingServerPort\" value=\"$((WELTAVEL_TEST_PORT + 1000))\"/" tests/bin/ZalvaRen.Weltavel.Tests.dll.config
fi
RUNNER=$(ls -d ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48)/xunit.console.exe
set +e
mono "$RUNNER" tests/bin/ZalvaRen.Weltavel.Tests.dll -noshadow -xml tests/bin/results.xml
RC=$?
set -e
python3 - <<'PY'
import xml.etree.ElementTree as E
a = E.parse("tests/bin/results.xml").getroot().find("assembly")
print(f"{int(a.get('passed'))} passed, {int(a.get('failed')) + int(a.get('errors', 0))} failed")
PY
exit $RC
