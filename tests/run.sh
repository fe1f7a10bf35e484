#!/usr/bin/env bash
# Builds the program and the tests, then runs the tests under Mono in a virtual X display.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build -nologo -v q DeskTopHarmony.Tests.vbproj
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
xvfb-run -a mono "$runner" bin/Debug/net48/DeskTopHarmony.Tests.dll -noappdomain 2>&1 | tee bin/xunit.out
# The closing line in the plain form: N passed, N failed.
awk '/Total: [0-9]+, Errors/ { gsub(",", ""); t=$3; e=$5; f=$7; s=$9; print "xunit: " t-e-f-s " passed, " e+f " failed, " s " skipped"; exit (e+f > 0) }' bin/xunit.out
