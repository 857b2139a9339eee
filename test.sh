#!/usr/bin/env bash
# Builds the solution and runs every test assembly under Mono and Xvfb.
set -euo pipefail
cd "$(dirname "$0")"

need=()
command -v mono >/dev/null || need+=(mono-complete)
command -v xvfb-run >/dev/null || need+=(xvfb xauth)
command -v socat >/dev/null || need+=(socat)
command -v gcc >/dev/null || need+=(gcc)
[ -e /usr/lib/x86_64-linux-gnu/libsqlite3.so.0 ] || [ -e /usr/lib/aarch64-linux-gnu/libsqlite3.so.0 ] || need+=(libsqlite3-0)
if [ ${#need[@]} -gt 0 ]; then
  apt-get update
  DEBIAN_FRONTEND=noninteractive apt-get install -y "${need[@]}"
fi

if [ -z "${TEST_SH_BUILT:-}" ]; then
  dotnet build HgLoggerPlus.sln -c Debug -nologo -v q
  stubs/build.sh
fi

# One X server for every test assembly.
if [ -z "${DISPLAY:-}" ]; then
  exec env TEST_SH_BUILT=1 xvfb-run -a -s "-screen 0 1280x1024x24 -noreset" "$0" "$@"
fi

runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe"
export MONO_IOMAP=all
export PATH="$PWD/stubs/bin:$PATH"
status=0
log=$(mktemp)
for dll in tests/*/bin/Debug/net48/*.Tests.dll; do
  [ -e "$dll" ] || continue
  echo "== $dll"
  # The program's and 007's tests open their stand-ins' ptys, which Mono's SerialPort does only with the ioctl shim.
  preload=""
  [[ $dll == */HgLoggerPlus.Tests.dll || $dll == */WelmeTiaDevices.Tests.dll ]] && preload="$PWD/stubs/Sensors1130/bin/libptyioctl.so"
  (cd "$(dirname "$dll")" && LD_PRELOAD="$preload" mono "$runner" "$(basename "$dll")" -noshadow -parallel none) 2>&1 | tee -a "$log" || status=1
done
# One closing line for all the assemblies.
awk -F'[:,] *' '/Total: [0-9]+, Errors/ { t += $2; e += $4; f += $6 } END { print "tests: " t - f - e " passed, " f + e " failed" }' "$log"
rm -f "$log"
exit $status
