#!/bin/bash
# Installs what is missing, builds, starts PostgreSQL with the schema and the site, and runs the tests.
set -e
cd "$(dirname "$0")"
bash start.sh
dotnet build tests/Tests.vbproj -nologo -v q
mono ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe tests/bin/Tests.dll -noshadow
