#!/bin/bash
# Starts the program (the frame PWPO.exe) from bin/ under Mono; builds it first if needed.
# Without a display it runs inside Xvfb. HKLM settings go to ./registry unless MONO_REGISTRY_PATH is set.
cd "$(dirname "$0")" || exit 1
[ -f bin/PWPO.exe ] || dotnet build Program.slnx -nologo -v q -clp:ErrorsOnly || exit 1
export MONO_IOMAP=all MONO_REGISTRY_PATH="${MONO_REGISTRY_PATH:-$PWD/registry}"
cd bin || exit 1
# The stand-in DTMs register themselves (what a DTM installer does).
mono StandInDtms.exe >/dev/null || exit 1
if [ -z "$DISPLAY" ]; then exec xvfb-run -a -s "-screen 0 1280x900x24" mono PWPO.exe "$@"; fi
exec mono PWPO.exe "$@"
