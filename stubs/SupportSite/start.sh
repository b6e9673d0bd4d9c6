#!/bin/bash
# Stand-in for the support site: builds it if needed, points the program at it through the registry value
# ALTERNATE WWW DOMAIN (HKLM\SOFTWARE\Tyre Database Systems\Settings, which Mono keeps under /etc/mono/registry
# or $MONO_REGISTRY_PATH) and runs it in the foreground. Usage: stubs/SupportSite/start.sh <port> <latest version> [folder for posted files]
cd "$(dirname "$0")" || exit 1
EXE=bin/Debug/net48/SupportSite.exe
[ "$EXE" -nt SupportSite.vb ] || dotnet build -nologo -v q SupportSite.vbproj >&2 || exit 1
KEY="${MONO_REGISTRY_PATH:-/etc/mono/registry}/LocalMachine/software/tyre database systems/settings"
mkdir -p "$KEY" && echo "<values><value name=\"ALTERNATE WWW DOMAIN\" type=\"string\">127.0.0.1:$1</value></values>" >"$KEY/values.xml" || exit 1
exec mono "$EXE" "$1" "$2" "${3:-/tmp/SupportSite}"
