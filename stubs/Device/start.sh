#!/bin/bash
# Stand-in for the device on a serial port: builds the device stand-in (Device.exe) and the pty shim (ptyshim.so)
# if missing, then serves FILE.ap3 as the monitor's memory on a pty linked at LINK (default /dev/ttyUSB0).
# An erase cuts FILE.ap3 to its header: give it a copy.
# Usage: start.sh FILE.ap3 [LINK]     Run the program with LD_PRELOAD=<this folder>/ptyshim.so so Mono opens the pty.
#        start.sh --build             only builds.
set -e
d=$(cd "$(dirname "$0")" && pwd)
[ -f "$d/ptyshim.so" ] || gcc -shared -fPIC -O2 -o "$d/ptyshim.so" "$d/ptyshim.c" -ldl
[ -f "$d/bin/Device.exe" ] || dotnet build "$d/Device.vbproj" -o "$d/bin" -v q -nologo >&2
[ "$1" = --build ] && exit 0
exec socat PTY,link="${2:-/dev/ttyUSB0}",raw,echo=0 EXEC:"mono $d/bin/Device.exe $(realpath "$1")"
