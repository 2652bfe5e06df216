#!/usr/bin/env bash
# Runs the built tests under Mono and Xvfb with their own TEMP, APPDATA and registry (HOME).
cd "$(dirname "$0")/.."
bin=tests/WindRose.Tests/bin/Release/net48
work=$(mktemp -d)
mkdir -p "$work/temp" "$work/appdata" "$work/home"
runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe)
HOME="$work/home" TEMP="$work/temp" APPDATA="$work/appdata" MONO_IOMAP=all \
  timeout 3000 xvfb-run -a mono "$runner" "$bin/WindRose.Tests.dll" -parallel none -noshadow -xml "$work/results.xml" "$@"
rc=$?
python3 - "$work/results.xml" <<'PY'
import sys, xml.etree.ElementTree as ET
try:
    a = ET.parse(sys.argv[1]).getroot().find('assembly')
    t, f, e = int(a.get('total')), int(a.get('failed')), int(a.get('errors'))
    s = int(a.get('skipped'))
    print(f"{t - f - s} passed, {f + e} failed" + (f", {s} skipped" if s else ""))
except Exception:
    print("0 passed, 1 failed")
PY
rm -rf "$work"
exit $rc
