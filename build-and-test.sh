#!/usr/bin/env bash
# README's test command: builds every project and runs every test.
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all DOTNET_CLI_TELEMETRY_OPTOUT=1 DOTNET_NOLOGO=1
bash 002_libPCSCpcscWrapper/tests/run.sh
bash 001_CardManager/tests/run-vb.sh
bash 001_CardManager/tests/run-maui.sh
