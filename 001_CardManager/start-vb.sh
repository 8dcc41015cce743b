#!/usr/bin/env bash
# Starts the VB card manager under Mono: builds it when needed (the build makes Card.mdb beside
# the exe from src/Card.sql when it is not there), on a virtual display when there is no DISPLAY.
set -euo pipefail
cd "$(dirname "$0")/src"
export MONO_IOMAP=all
dotnet build App.vbproj -nologo -v q
cd bin/App/Debug
if [ -n "${DISPLAY:-}" ]; then
  exec mono CardManager.exe "$@"
else
  exec xvfb-run -a -s "-screen 0 1280x1024x24" mono CardManager.exe "$@"
fi
