#!/usr/bin/env bash
# Builds Linkage and starts it under Mono on the current display, with the stand-ins of stubs/:
# officer.card in the stand-in reader's slot (STUB_CARD) and its PIN typed on the pad (STUB_PIN).
# STUB_CARD= ./start.sh starts it with no reader attached.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build src
cd src/bin/Debug/net48
cp -f cards/officer.card cards/reader.card
mkdir -p ~/.mono/registry/CurrentUser/software/microsoft/windows/currentversion/run
export STUB_CARD="${STUB_CARD-$PWD/cards/reader.card}" STUB_PIN="${STUB_PIN-1234}" MONO_IOMAP=all
exec mono Linkage.exe
