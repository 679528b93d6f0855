#!/bin/bash
# Builds and starts the page (scripts/start.sh), then builds and runs the xunit tests under Mono.
set -e
ROOT="$(cd "$(dirname "$0")/.." && pwd)"
bash "$ROOT/scripts/start.sh"
dotnet build "$ROOT/tests/Tests.vbproj" -nologo -v q -o "$ROOT/tests/bin/out"
PACKAGES="$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')"
MONO_IOMAP=all mono "$PACKAGES/xunit.runner.console/2.9.3/tools/net462/xunit.console.exe" "$ROOT/tests/bin/out/Tests.dll" -parallel none "$@"
