#!/bin/bash
# Starts the program as a user does: the Firebird server with the ERP database stand-in, the
# web-service stand-in on http://localhost:8085/ws/mobile/ (its data in stubs/wsmobile/dados), then
# Integracaomobile.exe from its folder, which holds McBancoFB.ini and logs/. Run as root.
set -e
cd "$(dirname "$0")"
stubs/erp/inicia_firebird.sh
stubs/erp/cria_banco.sh
dotnet build -v q src/Integracaomobile.vbproj
dotnet build -v q stubs/wsmobile/WsMobile.vbproj
mono stubs/wsmobile/bin/Debug/net48/WsMobile.exe http://localhost:8085/ws/mobile/ "$PWD/stubs/wsmobile/dados" &
ws=$!
if [ -z "$DISPLAY" ]; then
  Xvfb :99 -screen 0 1024x768x24 &
  xvfb=$!
  export DISPLAY=:99
  sleep 1
fi
trap 'kill $ws $xvfb 2>/dev/null' EXIT
cd src/bin/Debug/net48
mkdir -p logs
MONO_IOMAP=all mono Integracaomobile.exe
