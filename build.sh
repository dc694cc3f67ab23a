#!/usr/bin/env bash
# Builds the three programs into bin/, the program folder laid out as the package is deployed,
# with the stand-ins from stubs/ for the Windows parts they call, then runs the tests.
set -e
cd "$(dirname "$0")"
for p in 00*/src/*.vbproj stubs/*/*.vbproj; do dotnet build "$p" -o bin; done
gcc -shared -fPIC -o bin/libkernel32.so stubs/kernel32.c
cp stubs/certmgr.sh bin/Package/certmgr.exe
xvfb-run -a dotnet test tests
