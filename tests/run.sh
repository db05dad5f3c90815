#!/usr/bin/env bash
# Builds the program and the tests, then runs them under Mono with a display of their own and a
# scratch HOME, so that the registry (Mono keeps HKEY_CURRENT_USER under $HOME/.mono) starts empty,
# and with the stand-ins of stubs/ that the tests bring up on ports of their own.
set -eu
root=$(cd "$(dirname "$0")/.." && pwd)
out=$root/tests/bin/run
bash "$root/stubs/build.sh" "$out"
dotnet build "$root/tests/GalneVia.Tests.vbproj" -nologo -v q -o "$out"
runner=$(ls "${NUGET_PACKAGES:-$HOME/.nuget/packages}"/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe)
scratch=$(mktemp -d)
trap 'rm -rf "$scratch"' EXIT
export LD_LIBRARY_PATH="$out${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}" LD_PRELOAD="$out/libserial.so"
HOME=$scratch bash "$root/stubs/sandbox.sh" xvfb-run -a -s "-screen 0 1024x768x24" mono "$runner" "$out/GalneVia.Tests.exe" -noappdomain "$@"
