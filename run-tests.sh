#!/usr/bin/env bash
# Builds both projects with the native stand-ins and runs the C# and VB tests under Mono.
set -euo pipefail
cd "$(dirname "$0")"
for p in 002_MsgConnect/tests/MsgConnect.Tests.csproj 001_NAVService/tests/NAVService.Tests.vbproj; do
  dotnet build "$p" -c Release -nologo -v q
done
runner=$(ls "${NUGET_PACKAGES:-$HOME/.nuget/packages}"/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe)
export MONO_IOMAP=all
status=0
xvfb-run -a mono "$runner" 002_MsgConnect/tests/bin/Release/net48/MsgConnect.Tests.dll \
  001_NAVService/tests/bin/Release/net48/NAVService.Tests.dll -noshadow -parallel none -xml TestResults.xml || status=$?
python3 - <<'PY'
import xml.etree.ElementTree as ET
a = ET.parse("TestResults.xml").getroot().findall("assembly")
print("%d passed, %d failed, %d skipped" % tuple(sum(int(x.get(k)) for x in a) for k in ("passed", "failed", "skipped")))
PY
exit $status
