#!/usr/bin/env bash
# Starts the program under Mono against the unit stand-in: socat links a pty as COM7 in the
# program's folder to stubs/unit, whose memory is stubs/memory.txt (or the file given as the
# first argument). The stand-in stops when the program ends.
set -e
here=$(cd "$(dirname "$0")" && pwd)
memory=$(realpath "${1:-$here/memory.txt}")
bash "$here/build.sh"
cd "$here/../src/bin/Debug/net48"
socat PTY,link=COM7,raw,echo=0 EXEC:"mono $here/unit/bin/Debug/net48/Unit.exe $memory records.bin COM7" &
unit=$!
trap 'kill $unit' EXIT
sleep 2
LANG=uk_UA.UTF-8 MONO_IOMAP=all LD_PRELOAD="$here/bin/ptymodem.so" mono App.exe
