#!/usr/bin/env bash
# Builds the VB card manager and its tests, and runs the tests under Mono on a virtual display.
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build VbTests/VbTests.vbproj -nologo -v q
RUNNER=$(ls -d "$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')"xunit.runner.console/2.9.3/tools/net472/xunit.console.exe)
cd VbTests/bin/Debug
rc=0
timeout 900 xvfb-run -a -s "-screen 0 1280x1024x24" mono "$RUNNER" VbTests.dll -noshadow -parallel none | tee runner.log || rc=$?
# The runner's summary "Total: T, Errors: E, Failed: F, Skipped: S" as a plain closing line.
sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\), Skipped: \([0-9]*\).*/\1 \2 \3 \4/p' runner.log |
  awk '{ print "VbTests: " $1-$2-$3-$4 " passed, " $2+$3 " failed, " $4 " skipped" }'
exit $rc
