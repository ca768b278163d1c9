#!/usr/bin/env bash
# Builds everything, starts the example site (start.sh) and runs the tests against it.
set -e
cd "$(dirname "$0")"
trap 'bash start.sh stop' EXIT
bash start.sh
dotnet build tests/Tests.vbproj -nologo -v q
mono "$(find ~/.nuget/packages/xunit.runner.console/2.9.3 -path '*net472/xunit.console.exe')" tests/bin/Debug/net48/Tests.dll
