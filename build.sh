#!/usr/bin/env bash
# Builds the three programs into bin/, the program folder laid out as the package is deployed,
# with the stand-ins from stubs/ for the Windows parts they call, then runs the tests.
set -e
cd "$(dirname "$0")"
for p in 00*/src/*.vbproj stubs/*/*.vbproj; do dotnet build "$p" -o bin; done
gcc -shared -fPIC -o bin/libkernel32.so stubs/kernel32.c
cp stubs/certmgr.sh bin/Package/certmgr.exe
# -noreset: the display outlives StartUnInstall, the last client, for UnInstall.exe that it starts.
xvfb-run -a -s "-screen 0 1280x1024x24 -noreset" dotnet test tests
