#!/usr/bin/env bash
# Builds the game and its tests, then runs the tests under Mono on a virtual screen.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build -nologo -v q Kingdom.Tests.vbproj
cd bin/Debug/net48
MONO_IOMAP=all FONTCONFIG_FILE="$PWD/../../../../fonts.conf" \
  xvfb-run -a -s "-screen 0 1280x800x24" mono xunit.console.exe Kingdom.Tests.dll -parallel none -noappdomain
