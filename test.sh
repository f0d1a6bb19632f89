#!/usr/bin/env bash
# Builds everything and runs all the tests under Mono, with Xvfb where there is no display.
set -e
cd "$(dirname "$0")"
dotnet build Calbevio.sln -nologo -v quiet
runner="$(dotnet nuget locals global-packages -l | sed 's/^[^:]*: //')xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
export MONO_IOMAP=all
if [ -z "$DISPLAY" ]; then display=(xvfb-run -a); fi
"${display[@]}" mono "$runner" tests/bin/Debug/net48/Calbevio.Tests.dll -noshadow "$@"
