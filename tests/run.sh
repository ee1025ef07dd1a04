#!/usr/bin/env bash
# Builds the library, its programs, the stand-ins and the tests, then runs the tests under Mono in a
# virtual display. Arguments go to the xunit console runner, e.g. -class CSBrowser.Tests.DomTests
set -euo pipefail
cd "$(dirname "$0")/.."
dotnet build CSBrowser.sln -nologo -v q
runner=$(ls -d "${NUGET_PACKAGES:-$HOME/.nuget/packages}"/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
export MONO_IOMAP=all
log=$(mktemp)
status=0
xvfb-run -a -s "-screen 0 1280x1024x24" mono "$runner" tests/bin/Debug/net48/CSBrowser.Tests.dll -parallel none -noshadow -noappdomain "$@" 2>&1 | tee "$log" || status=$?
# The runner's summary as one plain closing line.
sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\), Skipped: \([0-9]*\).*/\1 \2 \3 \4/p' "$log" | tail -n 1 |
  while read -r total errors failed skipped; do
    echo "$((total - failed - skipped)) passed, $((failed + errors)) failed, $skipped skipped"
  done
rm -f "$log"
exit $status
