#!/usr/bin/env bash
# Builds the library and its tests, then runs the tests under Mono. Starts Xvfb when no display is set.
set -e
cd "$(dirname "$0")/.."
dotnet build tests/RentelinTimeLine.Tests -c Release
if [ -z "$DISPLAY" ]; then
  Xvfb :97 -screen 0 1280x800x24 >/dev/null 2>&1 &
  xvfb=$!
  trap 'kill $xvfb' EXIT
  export DISPLAY=:97
  sleep 1
fi
mono ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe \
  tests/RentelinTimeLine.Tests/bin/Release/net48/RentelinTimeLine.Tests.dll
