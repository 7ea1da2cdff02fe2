#!/usr/bin/env bash
# Installs what a fresh machine lacks, builds every project and runs every test under Mono.
# Ends with a line "N passed, N failed" and exits non-zero when a test fails.
set -euo pipefail
cd "$(dirname "$0")"
need=()
dpkg -s mono-complete >/dev/null 2>&1 || need+=(mono-complete)
command -v xvfb-run >/dev/null || need+=(xvfb xauth)
if [ ${#need[@]} -gt 0 ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq "${need[@]}" >/dev/null
fi
export MONO_IOMAP=all
dotnet build Civil3DToolkit.slnx -nologo -v q
runner=${NUGET_PACKAGES:-$HOME/.nuget/packages}/nunit.consolerunner/3.22.0/tools/nunit3-console.exe
mapfile -t suites < <(find . -path '*/bin/Debug/*' -name '*.Tests.dll' | sort)
# The X server does not reset when its last client leaves, so a window opened in that moment is not refused.
xvfb-run -a -s "-screen 0 1280x1024x8 -noreset" mono "$runner" --inprocess --noheader --result=TestResult.xml "${suites[@]}" || true
python3 - <<'PY'
import sys, xml.etree.ElementTree as ET
run = ET.parse("TestResult.xml").getroot()
passed, failed, total = int(run.get("passed")), int(run.get("failed")), int(run.get("total"))
print(f"{passed} passed, {failed} failed")
sys.exit(0 if failed == 0 and passed > 0 and passed + int(run.get("skipped", 0)) + int(run.get("inconclusive", 0)) == total else 1)
PY
