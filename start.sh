#!/usr/bin/env bash
# Starts ClientApp (Release build) under Xvfb with every stand-in up: CUPS and its queues, the shop
# stand-in on 127.0.0.1:8035, the host-program and winspool stand-ins, and a settings file that
# selects the Development environment. Set DISPLAY to use a running X server instead of Xvfb.
set -e
cd "$(dirname "$0")"
source stubs/setup.sh
dotnet build -c Release ClientApp/src/ClientApp.vbproj
out=ClientApp/src/bin/Release/net48
cp stubs/bin/SumatraPDF.exe "$out/"
[ -f "$out/MySettings.config" ] || cat > "$out/MySettings.config" <<'XML'
<?xml version="1.0" encoding="utf-8"?>
<configuration>
  <appSettings>
    <add key="App.Environment" value="Development" />
  </appSettings>
</configuration>
XML
python3 -m http.server 8035 --bind 127.0.0.1 --directory stubs/shop >/dev/null 2>&1 &
trap "kill $!" EXIT
if [ -n "$DISPLAY" ]; then mono "$out/ClientApp.exe"; else xvfb-run -a -s "-screen 0 1280x1024x24" mono "$out/ClientApp.exe"; fi
