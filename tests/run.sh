#!/usr/bin/env bash
# Builds the library, the SQL Server stand-in and the tests, then runs the tests one at a time
# under Mono, inside a virtual display for Windows Forms, with backslash paths mapped.
set -e
cd "$(dirname "$0")/.."
dotnet build tests/ObvaRix.Tests.vbproj -nologo -v q
packages=$(dotnet nuget locals global-packages --list | sed 's/^global-packages: //')
MONO_IOMAP=all xvfb-run -a mono "$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" \
  tests/bin/Debug/net48/ObvaRix.Tests.dll "$@"
