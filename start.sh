#!/usr/bin/env bash
# Builds GalneVia and starts it under Mono as a user would, with the stand-ins of stubs/: a station
# on /dev/ttyUSB0 and a modem with a station behind it on /dev/ttyUSB1.
# Arguments go to the program (a culture name such as en-GB). Without a display it runs under Xvfb.
set -eu
root=$(cd "$(dirname "$0")" && pwd)
out=$root/src/bin/run
bash "$root/stubs/build.sh" "$out"
dotnet build "$root/src/GalneVia.vbproj" -nologo -v q -o "$out" >/dev/null
bash "$root/stubs/standin.sh" "$out/station/Station.exe" /dev/ttyUSB0 2>"$out/station0.log" &
bash "$root/stubs/standin.sh" "$out/station/Station.exe" /dev/ttyUSB1 mode=modem 2>"$out/modem1.log" &
trap 'kill $(jobs -p) 2>/dev/null' EXIT
sleep 1
export LD_LIBRARY_PATH="$out${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}" LD_PRELOAD="$out/libserial.so"
display=()
[ -n "${DISPLAY:-}" ] || display=(xvfb-run -a -s "-screen 0 1024x768x24")
bash "$root/stubs/sandbox.sh" "${display[@]}" mono "$out/GalneVia.exe" "$@"
