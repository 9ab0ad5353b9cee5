#!/usr/bin/env bash
# Builds both programs, both test projects and the stand-ins, then runs all tests under Mono.
# Ends with the line "N passed, N failed"; exits non-zero when a build or a test fails.
set -euo pipefail
cd "$(dirname "$0")"
root=$PWD

make -s -C stubs
dotnet build -nologo -v q src/Melravel/Melravel.csproj
dotnet build -nologo -v q src/App.vbproj
dotnet build -nologo -v q tests/Melravel.Tests/Melravel.Tests.csproj
dotnet build -nologo -v q tests/Keybinder.Tests/Keybinder.Tests.vbproj

packages=$(dotnet nuget locals global-packages --list | sed 's/^global-packages: //')
runner="$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
export LD_LIBRARY_PATH="$root/stubs/bin${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}"
export MONO_IOMAP=all MONO_CONFIG="$root/stubs/bin/mono.config"
results="$root/tests/results"
mkdir -p "$results"
rm -f "$results/results.xml"
# The tests run in the runner's own domain: Mono can hang while it unloads a test domain or
# ends the process (its timer thread dies of the abort). The results file is written before
# either, so the run is stopped once that file has stood for 30 s (or after 40 minutes in all),
# and the file decides.
set +e
setsid xvfb-run -a -s "-screen 0 1280x1024x24" mono "$runner" \
    tests/Melravel.Tests/bin/Debug/net48/Melravel.Tests.dll \
    tests/Keybinder.Tests/bin/Debug/net48/Keybinder.Tests.dll \
    -noshadow -parallel none -appdomains denied -xml "$results/results.xml" &
pid=$!
waited=0
while kill -0 $pid 2>/dev/null && [ $waited -lt 30 ] && [ $SECONDS -lt 2400 ]; do
    sleep 1
    [ -s "$results/results.xml" ] && waited=$((waited + 1))
done
kill -- -$pid 2>/dev/null
wait $pid
set -e
python3 - "$results/results.xml" > "$results/summary.txt" <<'PY'
import sys, xml.etree.ElementTree as ET
try:
    a = ET.parse(sys.argv[1]).getroot().findall("assembly")
except Exception:
    a = []
passed = sum(int(x.get("passed", 0)) for x in a)
failed = sum(int(x.get("failed", 0)) + int(x.get("errors", 0)) for x in a)
# Both test assemblies must have run.
print(f"{passed} passed, {failed + 2 - min(len(a), 2)} failed")
PY
cat "$results/summary.txt"
grep -q " 0 failed$" "$results/summary.txt"
