#!/usr/bin/env bash
# Builds the installer and starts it under Mono from its own folder, with the stand-ins in stubs/:
# the download site, drive C: and xdg-open. Under Xvfb when there is no display.
set -e
cd "$(dirname "$0")"
dotnet build src -nologo -v q
stubs/downloads-site
stubs/drive-c src/bin/Debug/net48
export PATH=$PWD/stubs:$PATH MONO_IOMAP=all
cd src/bin/Debug/net48
[ -n "$DISPLAY" ] || exec xvfb-run -a mono SmartMovingModInstaller.exe
exec mono SmartMovingModInstaller.exe
