#!/bin/bash
# Starts DalraLin: builds it if needed, starts the stand-in servers on 127.0.0.1:8731, then the
# program under Mono (under Xvfb when there is no display).
set -e
cd "$(dirname "$0")"
app=006_NorveTecDalraLin/src/bin/Debug
dotnet build DalraLin.sln -nologo -v q -clp:ErrorsOnly
export MONO_IOMAP=all
export PATH="$PWD/stubs:$PATH"
mono stubs/Servers/bin/Debug/DalraLinServers.exe --port 8731 --stations stubs/Servers/stations.txt --podcasts stubs/Servers/podcasts > /dev/null &
servers=$!
trap 'kill $servers 2>/dev/null' EXIT
if [ -z "$DISPLAY" ]; then xvfb-run -a -s "-screen 0 480x800x24" mono "$app/DalraLin.exe"; else mono "$app/DalraLin.exe"; fi
