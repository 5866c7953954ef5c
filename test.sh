#!/usr/bin/env bash
# Builds every part into bin/ and runs all tests (xunit's console runner under Mono, in Xvfb).
set -eo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build dnetc.slnx -c Release -nologo -clp:ErrorsOnly
xvfb-run -a mono "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" bin/DnetcTests.dll -noshadow "$@"
