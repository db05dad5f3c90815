#!/usr/bin/env bash
# Builds GalneVia and starts it under Mono as a user would, with the stand-ins of stubs/.
# Arguments go to the program (a culture name such as en-GB). Without a display it runs under Xvfb.
set -eu
root=$(cd "$(dirname "$0")" && pwd)
out=$root/src/bin/run
mkdir -p "$out"
gcc -shared -fPIC -O2 -o "$out/libuser32.so" "$root/stubs/user32.c"
dotnet build "$root/src/GalneVia.vbproj" -nologo -v q -o "$out" >/dev/null
export LD_LIBRARY_PATH="$out${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}"
display=()
[ -n "${DISPLAY:-}" ] || display=(xvfb-run -a -s "-screen 0 1024x768x24")
bash "$root/stubs/sandbox.sh" "${display[@]}" mono "$out/GalneVia.exe" "$@"
