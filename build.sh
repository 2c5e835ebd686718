#!/usr/bin/env bash
# Builds the service, the SQL Server stand-in and the tests, then runs the tests under Mono
# (xunit.console, one at a time) and ends with the line 'N passed, N failed'.
set -eu -o pipefail
cd "$(dirname "$0")"
dotnet build tests/Tests.vbproj
packages=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
export MONO_IOMAP=all MONO_REGISTRY_PATH=$(mktemp -d)
xvfb-run -a mono "$packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe" tests/bin/Debug/net48/Tests.dll -parallel none -noshadow |
  awk '{ print } match($0, /Total: [0-9]+, Errors: [0-9]+, Failed: [0-9]+, Skipped: [0-9]+/) {
    split(substr($0, RSTART, RLENGTH), n, /[^0-9]+/); print n[2] - n[4] - n[5] " passed, " n[4] " failed" }'
