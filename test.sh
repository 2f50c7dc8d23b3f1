#!/bin/bash
# Builds TDSS Config, the reg.exe stand-in and the tests, then runs the tests under mono on a
# registry folder of their own, with the stand-ins of stubs/ first on PATH.
set -e
cd "$(dirname "$0")"
dotnet build stubs/RegStub/RegStub.vbproj
dotnet build tests/WindowsApplication2.Tests.vbproj
rm -rf tests/registry
export MONO_REGISTRY_PATH=$PWD/tests/registry MONO_IOMAP=all TEMP=/tmp/ PATH=$PWD/stubs:$PATH
runner=(mono "${NUGET_PACKAGES:-$HOME/.nuget/packages}/nunit.consolerunner/3.22.0/tools/nunit3-console.exe" --inprocess "$@" tests/bin/Debug/net48/WindowsApplication2.Tests.dll)
if [ -z "$DISPLAY" ]; then xvfb-run -a -s "-screen 0 1280x1024x24" "${runner[@]}"; else "${runner[@]}"; fi
