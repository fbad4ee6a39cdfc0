#!/usr/bin/env bash
# Builds the program, the unit stand-in and the serial-driver shim (stubs/bin/ptymodem.so).
set -e
here=$(cd "$(dirname "$0")" && pwd)
dotnet build "$here/../src/App.vbproj" -nologo -v q
dotnet build "$here/unit/Unit.vbproj" -nologo -v q
mkdir -p "$here/bin"
gcc -shared -fPIC -o "$here/bin/ptymodem.so" "$here/ptymodem.c" -ldl
