#!/usr/bin/env bash
# Builds the program and the tests, then runs the tests under Mono in a virtual X display.
set -eu
cd "$(dirname "$0")"
dotnet build -nologo -v q DeskTopHarmony.Tests.vbproj
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
# The runner's own exit code is not read: Mono may crash in a finalizer as the process ends,
# after the summary. The summary decides, and a run without one fails.
xvfb-run -a mono "$runner" bin/Debug/net48/DeskTopHarmony.Tests.dll -noappdomain 2>&1 | tee bin/xunit.out || true
awk '/Total: [0-9]+, Errors/ { gsub(",", ""); t=$3; e=$5; f=$7; s=$9; found=1 }
     END { if (!found) { print "xunit: no summary: 0 passed, 1 failed"; exit 1 }
           print "xunit: " t-e-f-s " passed, " e+f " failed, " s " skipped"; exit (e+f > 0) }' bin/xunit.out
