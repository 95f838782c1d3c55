#!/bin/sh
# Starts the built program under mono, with the stand-ins in stubs/ for the Windows services.
# On a machine with no screen: xvfb-run -a -s -noreset ./run.sh /1
here=$(cd "$(dirname "$0")" && pwd)
out="$here/src/bin/Debug/net48"
export PATH="$here/stubs:$PATH" MONO_PATH="$out"
mkdir -p "$HOME/.mono/registry/CurrentUser/software/microsoft/windows/currentversion/run" "$HOME/.windows"
[ -f "$HOME/.windows/updates.txt" ] || cp "$here/stubs/updates.txt" "$HOME/.windows/updates.txt"
exec mono "$out/NaprawPDFInsertGT.exe" "$@"
