#!/usr/bin/env bash
# Starts UpdateChecker against the update service stand-in (stubs/UpdateService) on this machine: builds
# both, starts the stand-in on port 80, points the built UpdateChecker.exe.config at it and runs
# UpdateChecker under Mono with the arguments given, on Xvfb where there is no X display.
set -e
cd "$(dirname "$0")"
dotnet build src -nologo -v q
dotnet build stubs/UpdateService -nologo -v q
sed -i 's#http://updates.example/productupdatesservice/updates.asmx#http://localhost/productupdatesservice/updates.asmx#' src/bin/Debug/net48/UpdateChecker.exe.config
(cd stubs/UpdateService/bin/Debug/net48 && exec mono UpdateService.exe) &
trap 'kill $(jobs -p) 2>/dev/null' EXIT
if [ -z "$DISPLAY" ]; then
    Xvfb :99 -screen 0 1024x768x24 &
    export DISPLAY=:99
fi
sleep 2
MONO_IOMAP=all mono src/bin/Debug/net48/UpdateChecker.exe "$@"
