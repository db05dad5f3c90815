#!/usr/bin/env bash
# Builds the stand-ins into DIR: libuser32.so, libserial.so and station/Station.exe.
#   build.sh DIR
set -eu
here=$(cd "$(dirname "$0")" && pwd)
mkdir -p "$1"
gcc -shared -fPIC -O2 -o "$1/libuser32.so" "$here/user32.c"
gcc -shared -fPIC -O2 -o "$1/libserial.so" "$here/serial.c" -ldl
dotnet build "$here/station/Station.vbproj" -nologo -v q -o "$1/station" >/dev/null
