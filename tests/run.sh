#!/usr/bin/env bash
# Builds the service, the stand-ins and the tests, starts the stand-ins and runs the tests with mono.
# Needs mono-complete, postgresql-15 and the .NET SDK; run as root.
set -e
cd "$(dirname "$0")/.."
dotnet build tests/EDKB04.Tests/EDKB04.Tests.vbproj -nologo -v q
dotnet build stubs/SqlServer/SqlServer.vbproj -nologo -v q
bash stubs/start.sh
mono tests/EDKB04.Tests/bin/Debug/net48/EDKB04.Tests.exe
