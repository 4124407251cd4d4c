#!/usr/bin/env bash
# Builds every part and runs every test under Mono: bash test.sh
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build FuelStation.slnx -c Debug -nologo -v q
runner=$(ls -d "${NUGET_PACKAGES:-$HOME/.nuget/packages}"/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe)
mkdir -p out
passed=0; failed=0; status=0
for dll in tests/*/bin/Debug/net48/*.Tests.dll; do
  name=$(basename "$dll" .dll)
  mono "$runner" "$dll" -nologo -noshadow -xml "out/$name.xml" || status=1
  read -r p f < <(python3 - "out/$name.xml" <<'PY'
import sys, xml.etree.ElementTree as ET
a = ET.parse(sys.argv[1]).getroot().find('assembly')
print(int(a.get('passed')), int(a.get('failed')) + int(a.get('errors', 0)))
PY
  ) || { p=0; f=1; }
  passed=$((passed + p)); failed=$((failed + f))
done
echo "$passed passed, $failed failed"
[ "$failed" -eq 0 ] && [ "$status" -eq 0 ]
