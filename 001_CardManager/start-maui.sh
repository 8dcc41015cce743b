#!/usr/bin/env bash
# Start command of the C# smart-card manager: pcscd, a virtual TCOS 3 card in reader 0 and a TCOS 4 card in
# reader 1 (stubs/VirtualCard), then the app in the terminal host (stubs/MauiHost). Everything stops on quit.
set -euo pipefail
cd "$(dirname "$0")/.."
dotnet build stubs/MauiHost/MauiHost.csproj -nologo -v q -o stubs/MauiHost/bin/host >/dev/null
source stubs/VirtualCard/cards.sh
cards_build
trap cards_stop EXIT
pcscd_start
card_start stubs/VirtualCard/tcos3.card 35963
card_start stubs/VirtualCard/tcos4.card 35964
dotnet stubs/MauiHost/bin/host/MauiHost.dll
