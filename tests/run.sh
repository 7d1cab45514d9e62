#!/usr/bin/env bash
# Prépare la machine (stubs/setup.sh), compile src/, stubs/, example/ et tests/, puis lance les
# tests sous Mono dans un écran Xvfb.
set -euo pipefail
cd "$(dirname "$0")/.."
bash stubs/setup.sh
dotnet build example -nologo -v q
dotnet build tests -nologo -v q
export PGHOST=localhost http_proxy="http://127.0.0.1:${GEOCODER_PORT:-8089}"
xvfb-run -a mono "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" \
    tests/bin/Debug/net48/ObsaTix.Tests.dll -parallel none
