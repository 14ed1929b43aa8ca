#!/usr/bin/env bash
# Builds Generic.LogD, DescargarFicherosUltimaVersion and the tests, then runs the tests under Mono.
# Needs a display (DISPLAY) for the download test.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build tests/Tests.vbproj -c Release
export MONO_IOMAP=all
export MONO_EVENTLOG_TYPE="${MONO_EVENTLOG_TYPE:-local:$PWD/tests/bin/eventlog}"
cd tests/bin/Release/net48
timeout 600 mono "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" Tests.exe -noshadow
