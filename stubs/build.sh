#!/usr/bin/env bash
# Builds the stand-ins in stubs/: Analyzer2537, Sensors1130 and Instrument26002700 (C#, run under
# mono) and the LD_PRELOAD ioctl shim Sensors1130/bin/libptyioctl.so that lets Mono's SerialPort
# open a pty.
set -euo pipefail
cd "$(dirname "$0")"
for project in Analyzer2537/Analyzer2537.csproj Sensors1130/Sensors1130.csproj Instrument26002700/Instrument26002700.csproj; do
  dotnet build "$project" -c Debug -nologo -v q
done
mkdir -p Sensors1130/bin
[ Sensors1130/bin/libptyioctl.so -nt Sensors1130/ptyioctl.c ] ||
  gcc -shared -fPIC -O2 -o Sensors1130/bin/libptyioctl.so Sensors1130/ptyioctl.c -ldl
