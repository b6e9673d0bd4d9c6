#!/bin/bash
# Starts the program with its stand-ins: the support site (stubs/SupportSite) on 127.0.0.1:8080, announcing
# version ${VERSION:-3.2.0.0}, and the device (stubs/Device) on /dev/ttyUSB0 with the AP3 file given
# (default stubs/Device/sample.ap3; a copy, so that
# erasing leaves the file as it is) as its memory. Excel and VB6 compatibility stand-ins are built into the program.
cd "$(dirname "$0")/.." || exit 1
dotnet build src/CyveVik.vbproj -nologo -v q || exit 1
stubs/Device/start.sh --build || exit 1
stubs/SupportSite/start.sh 8080 "${VERSION:-3.2.0.0}" & SITE=$!
cp "${1:-stubs/Device/sample.ap3}" /tmp/device-memory.ap3 || exit 1
stubs/Device/start.sh /tmp/device-memory.ap3 /dev/ttyUSB0 & DEVICE=$!
trap 'kill $SITE $DEVICE 2>/dev/null' EXIT
sleep 3
cd src/bin/Debug/net48 && LD_PRELOAD="$OLDPWD/stubs/Device/ptyshim.so" MONO_IOMAP=all mono CyveVik.exe
