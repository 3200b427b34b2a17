#!/usr/bin/env bash
# Builds the tests and runs them under mono; the tests start the application with start.sh.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build Security.Tests.vbproj -nologo -v q
runner=$(find "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3" -name xunit.console.exe -path '*net452*')
mono "$runner" bin/Debug/net48/Security.Tests.dll
