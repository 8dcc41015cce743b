#!/usr/bin/env bash
# Builds libPCSC and its tests, starts pcscd and the virtual card in "Virtual PCD 00 00" (stubs/VirtualCard), runs the
# tests and stops pcscd and the card by PID on exit.
set -euo pipefail
cd "$(dirname "$0")/../.."
source stubs/VirtualCard/cards.sh
trap cards_stop EXIT
cards_build
dotnet build 002_libPCSCpcscWrapper/tests/libPCSC.Tests -nologo -v q
pcscd_start
card_start "$VCARD_DIR/tcos.card" 35963
export VCARD_DIR
dotnet test 002_libPCSCpcscWrapper/tests/libPCSC.Tests --no-build -nologo
