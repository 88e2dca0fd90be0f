#!/usr/bin/env bash
# Builds the game and its tests, then runs the tests under Mono on a virtual screen.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build -nologo -v q Kingdom.Tests.vbproj
cd bin/Debug/net48
status=0
MONO_IOMAP=all FONTCONFIG_FILE="$PWD/../../../../fonts.conf" \
  xvfb-run -a -s "-screen 0 1280x800x24" mono xunit.console.exe Kingdom.Tests.dll -parallel none -noappdomain \
  | tee xunit.log || status=$?
# The runner's summary as the plain closing line: N passed, N failed.
sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\), Skipped: \([0-9]*\).*/\1 \2 \3 \4/p' xunit.log \
  | awk '{ print "tests: " ($1 - $2 - $3 - $4) " passed, " ($2 + $3) " failed, " $4 " skipped" }'
exit $status
