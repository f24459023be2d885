#!/bin/bash
# Builds every project (Wasp, stand-in, application, example plug-ins, host, tests) and runs the xunit tests under Mono.
set -e
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build examples/ExamplePlugIns/ExamplePlugIns.vbproj -nologo -v q
dotnet build tests/Tests.vbproj -nologo -v q
dotnet build WeltavelWebServerASP/src/WeltavelWebServerASP.vbproj -nologo -v q
# A test port of its own also moves the stand-in's reporting server, so that several runs can share a machine.
if [ -n "$WELTAVEL_TEST_PORT" ]; then
    sed -i "s/\"ReportingServerPort\" value=\"[0-9]*\"/\"ReportingServerPort\" value=\"$((WELTAVEL_TEST_PORT + 1000))\"/" tests/bin/ZalvaRen.Weltavel.Tests.dll.config
fi
RUNNER=$(ls -d ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48)/xunit.console.exe
set +e
rm -f tests/bin/results.xml
timeout 1800 mono "$RUNNER" tests/bin/ZalvaRen.Weltavel.Tests.dll -noshadow -xml tests/bin/results.xml
# The results file decides: Mono may still abort a timer thread at shutdown, after every test has run.
python3 - <<'PY'
import sys, xml.etree.ElementTree as E
a = E.parse("tests/bin/results.xml").getroot().find("assembly")
failed = int(a.get('failed')) + int(a.get('errors', 0))
print(f"{int(a.get('passed'))} passed, {failed} failed")
sys.exit(1 if failed or int(a.get('total')) == 0 else 0)
PY
