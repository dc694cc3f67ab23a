#!/bin/sh
# Stand-in for Windows' certmgr.exe, copied into the program folder as Package/certmgr.exe. As
# Install.exe runs it,
#   certmgr.exe -add -c <file> -s -r localMachine root
# it hands the certificate on to Mono's own certmgr, adding it to the machine's root store (Trust).
while [ $# -gt 0 ]; do
    [ "$1" = -c ] && file=$2
    shift
done
exec certmgr -add -c -m Trust "$file"
