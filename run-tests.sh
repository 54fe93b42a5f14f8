#!/usr/bin/env bash
# Builds src/, stubs/ and tests/ and runs all tests with xunit's console runner under Mono.
# Installs Mono (with libgdiplus and a font) from Debian's packages where it is missing.
set -euo pipefail
cd "$(dirname "$0")"
if ! dpkg -s mono-complete libgdiplus fonts-dejavu-core >/dev/null 2>&1; then
  apt-get update -q
  DEBIAN_FRONTEND=noninteractive apt-get install -y -q mono-complete libgdiplus fonts-dejavu-core
fi
dotnet build tests/WADServices.Tests.vbproj -c Release -nologo -v q -clp:ErrorsOnly
dotnet build examples/PreviewLayout/PreviewLayout.vbproj -c Release -nologo -v q -clp:ErrorsOnly
packages=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
runner="$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
set +e
mono "$runner" tests/bin/Release/net48/WADServices.Tests.dll -noshadow -parallel none "$@" | tee /tmp/wad-xunit.log
rc=${PIPESTATUS[0]}
set -e
summary=$(grep -E 'Total: [0-9]+' /tmp/wad-xunit.log | tail -1)
total=$(sed -E 's/.*Total: ([0-9]+).*/\1/' <<<"$summary")
failed=$(sed -E 's/.*Failed: ([0-9]+).*/\1/' <<<"$summary")
errors=$(sed -E 's/.*Errors: ([0-9]+).*/\1/' <<<"$summary")
skipped=$(sed -E 's/.*Skipped: ([0-9]+).*/\1/' <<<"$summary")
echo "$((total - failed - skipped)) passed, $((failed + errors)) failed"
exit $rc
