#!/bin/sh
# Starts the built WebStatus service in the foreground, as the service controller would: from its
# own folder (the one given, holding WebStatus.exe, ws.xml and WebStatus.log) under Debian's
# mono-service, run by a copy of mono in that folder so the service takes it as its home.
# SIGTERM (kill `cat <folder>/wsService.lock`) stops it.
cd "${1:?usage: start-service.sh <folder with WebStatus.exe>}" || exit 1
cp /usr/bin/mono-sgen ./mono
MONO_IOMAP=all exec ./mono /usr/lib/mono/4.5/mono-service.exe -l:wsService.lock WebStatus.exe
