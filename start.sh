#!/usr/bin/env bash
# Builds the game and starts it under Mono on a 1280x800, 24-bit virtual screen.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build -nologo -v q src/Kingdom.vbproj
cd src/bin/Debug/net48
MONO_IOMAP=all FONTCONFIG_FILE="$PWD/../../../../fonts.conf" \
  xvfb-run -a -s "-screen 0 1280x800x24" mono Kingdom.exe
