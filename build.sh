#!/bin/bash
# Builds the stand-ins of stubs/, both parts and the tests; "./build.sh test" then runs the tests.
set -e
cd "$(dirname "$0")"
gcc -shared -fPIC -O2 -Wall -o stubs/libwinapi.so stubs/winapi.c -lgdiplus -lX11
dotnet build tests/GM2Tests.vbproj
if [ "$1" = test ]; then
    MONO_IOMAP=all xvfb-run -a mono "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" \
        tests/bin/Debug/net48/GM2Tests.dll -noshadow
fi
