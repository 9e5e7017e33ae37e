#!/usr/bin/env bash
# Builds LorvoLio and its tests, starts the services they need (stubs/services.sh) and runs the
# tests under Mono with xunit's console runner.
set -uo pipefail
cd "$(dirname "$0")/.."
dotnet build tests/LorvoLio.Tests.vbproj -c Release -nologo -v q || exit 1
source stubs/services.sh || exit 1
trap parar_servicos EXIT
RUNNER=${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
mono "$RUNNER" tests/bin/Release/net48/LorvoLio.Tests.dll -noshadow -parallel none | tee "$SERVICOS_DIR/xunit.log"
RC=${PIPESTATUS[0]}
# The closing line: N passed, N failed.
sed -nE 's/.*Total: ([0-9]+), Errors: ([0-9]+), Failed: ([0-9]+), Skipped: ([0-9]+).*/\1 \2 \3 \4/p' "$SERVICOS_DIR/xunit.log" |
    { read -r T E F S && echo "$((T - E - F - S)) passed, $((E + F)) failed, $S skipped"; }
exit "$RC"
