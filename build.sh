#!/usr/bin/env bash
# Builds the three programs into bin/, the program folder laid out as the package is deployed.
set -e
cd "$(dirname "$0")"
for p in 00*/src/*.vbproj; do dotnet build "$p" -o bin; done
