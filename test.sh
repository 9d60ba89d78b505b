#!/bin/bash
# Builds the program and its tests, then runs every test under Mono in a virtual display.
set -e
cd "$(dirname "$0")"
dotnet build tests/DynaTrax.Tests.vbproj -nologo -v q -clp:ErrorsOnly
export MONO_IOMAP=all
xvfb-run -a mono ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe \
  tests/bin/Debug/net48/DynaTrax.Tests.dll -parallel none -noappdomain
