#!/usr/bin/env bash
# Starts ApmConfigurator as its users would here: builds it and the stand-ins, publishes the stand-in
# DeviceSelector.exe as DeviceSelector.enc on the stand-in update web site, and stops that when the program ends.
# Arguments go to the program (/remove uninstalls).
set -e
cd "$(dirname "$0")"
for project in src stubs/DeviceSelector stubs/UpdateServer; do dotnet build --nologo -v q "$project" >/dev/null; done
site=$(mktemp -d)
server=stubs/UpdateServer/bin/Debug/net48/UpdateServer.exe
mono "$server" encode stubs/DeviceSelector/bin/Debug/net48/DeviceSelector.exe "$site/DeviceSelector.enc"
mono "$server" 8765 "$site" &
trap "kill $!; rm -rf '$site'" EXIT
MONO_IOMAP=all http_proxy=http://127.0.0.1:8765 mono src/bin/Debug/net48/ApmConfigurator.exe "$@"
