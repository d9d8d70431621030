#!/usr/bin/env bash
# Starts the SQL Server stand-in (port 1433) and the program with its stand-ins. Barcodes are typed on
# standard input, one a line. Without a display, it runs under Xvfb on a screen of the terminal's size
# (240x320), full screen as on the terminal.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build Livraisons.sln -v quiet -nologo >/dev/null
app=001_Livraisons/src/bin/Debug/net48
# The flash utility stand-in goes where the program looks for it: \EFlash.exe.
cp stubs/EFlash/bin/Debug/net48/EFlash.exe /EFlash.exe
(cd stubs/SqlServer/bin/Debug/net48 && exec mono SqlServer.exe 1433) &
server=$!
trap 'kill $server' EXIT
sleep 2
cd "$app"
if [ -n "${DISPLAY:-}" ]; then
  MONO_IOMAP=all mono Livraisons.exe
else
  MONO_IOMAP=all xvfb-run -a -s "-screen 0 240x320x24" \
    bash -c 'matchbox-window-manager -use_titlebar no & exec mono Livraisons.exe'
fi
