#!/usr/bin/env bash
# Builds the C# smart-card manager with its tests, starts pcscd, a virtual TCOS 3 card in reader 0 and a TCOS 4
# card in reader 1 (stubs/VirtualCard), runs CardManager.Tests, and stops them by PID.
set -euo pipefail
cd "$(dirname "$0")/../.."
source stubs/VirtualCard/cards.sh
cards_build
dotnet build 001_CardManager/tests/CardManager.Tests/CardManager.Tests.csproj -nologo -v q
trap cards_stop EXIT
pcscd_start
card_start stubs/VirtualCard/tcos3.card 35963
card_start stubs/VirtualCard/tcos4.card 35964
dotnet test 001_CardManager/tests/CardManager.Tests/CardManager.Tests.csproj --no-build -nologo
