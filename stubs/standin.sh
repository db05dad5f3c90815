#!/usr/bin/env bash
# Brings up the station stand-in (or, with mode=modem, the modem stand-in) on a serial port of
# its own: socat links a pseudo-terminal to PORT and runs the stand-in on its other end.
#   standin.sh STATION_EXE PORT [key=value ...]     (runs until it is stopped)
exe=$1 port=$2
shift 2
exec socat pty,link="$port",raw,echo=0 EXEC:"mono $exe $*"
