#!/bin/bash
# Builds the stand-ins for the device and its cable (not part of PLoader): the device program
# stubs/device and the modem-line library stubs/ptyline.so.
set -e
cd "$(dirname "$0")"
dotnet build device -nologo -v q
gcc -shared -fPIC -o ptyline.so ptyline.c -ldl
