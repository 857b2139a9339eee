#!/usr/bin/env bash
# Starts HgLogger Plus under Mono (under Xvfb when there is no display), building it first when
# it is missing or older than its sources. The program runs in the caller's working folder.
set -euo pipefail
root="$(cd "$(dirname "$0")" && pwd)"
exe="$root/003_HgLoggerPlus/src/bin/Debug/net48/HgLoggerPlus.exe"
if [ ! -e "$exe" ] || [ -n "$(find "$root"/00[3-6]_* \( -name bin -o -name obj \) -prune -o -type f -newer "$exe" -print -quit)" ]; then
  dotnet build "$root/HgLoggerPlus.sln" -c Debug -nologo -v q
fi
export MONO_IOMAP=all
export PATH="$root/stubs/bin:$PATH"
if [ -n "${DISPLAY:-}" ]; then
  exec mono "$exe" "$@"
else
  exec xvfb-run -a mono "$exe" "$@"
fi
