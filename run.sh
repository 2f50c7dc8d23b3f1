#!/bin/bash
# Starts TDSS Config under mono, with the stand-ins of stubs/ first on PATH and the registry kept
# in registry/, which is filled from stubs/machine.reg the first time. Arguments pass on (-l LOGFILE).
here=$(cd "$(dirname "$0")" && pwd)
export MONO_REGISTRY_PATH=$here/registry MONO_IOMAP=all TEMP=/tmp/ PATH=$here/stubs:$PATH
[ -d "$MONO_REGISTRY_PATH" ] || reg.exe import "$here/stubs/machine.reg"
program=(mono "$here/src/bin/Debug/net48/WindowsApplication2.exe" "$@")
if [ -z "$DISPLAY" ]; then exec xvfb-run -a -s "-screen 0 1280x1024x24" "${program[@]}"; else exec "${program[@]}"; fi
