#!/usr/bin/env bash
# Builds the program, the stand-ins and the tests, then runs the tests under Mono and Xvfb.
set -e
here=$(cd "$(dirname "$0")" && pwd)
bash "$here/../stubs/build.sh"
dotnet build "$here/Tests.vbproj" -nologo -v q
cd "$here/bin/Debug/net48"
LANG=uk_UA.UTF-8 MONO_IOMAP=all xvfb-run -a env LD_PRELOAD="$here/../stubs/bin/ptymodem.so" \
  timeout 900 mono "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" Tests.dll -parallel none "$@"
