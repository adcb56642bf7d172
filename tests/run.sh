#!/usr/bin/env bash
# Builds the solution and runs every test under Mono; ends with the line "N passed, N failed".
set -e
cd "$(dirname "$0")/.."
dotnet build velvatix.sln -nologo -v q -c Release
export MONO_IOMAP=all
runner="$(dotnet nuget locals global-packages -l | sed 's/^[^:]*: *//')/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe"
rm -f tests/TestResults.xml
timeout 1800 xvfb-run -a mono --debug "$runner" tests/bin/Release/net48/velvatix.Tests.dll -xml tests/TestResults.xml -noshadow || true
python3 - <<'PY'
import sys, xml.etree.ElementTree as ET
try:
    root = ET.parse('tests/TestResults.xml').getroot()
except Exception as e:
    print('0 passed, 1 failed  (no test results: %s)' % e); sys.exit(1)
p = f = 0
for a in root.iter('assembly'):
    p += int(a.get('passed', 0)); f += int(a.get('failed', 0)) + int(a.get('errors', 0) or 0)
print(f'{p} passed, {f} failed')
sys.exit(1 if f else 0)
PY
