#!/usr/bin/env bash
# Builds every part of the solution and runs the xunit tests under Mono.
#   bash build.sh          build + test
#   bash build.sh build    build only
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build Mediaplus.sln -nologo -v:q -clp:ErrorsOnly
# Stand-ins (stubs/): the native user32/kernel32/oleacc for Mono (gcc), laid next to the assemblies
# calling them; the registry keys an installed Office leaves behind, in Mono's registry.
bash stubs/native/make.sh
if [ -f stubs/setup/bin/Debug/OfficeStandInSetup.exe ]; then mono stubs/setup/bin/Debug/OfficeStandInSetup.exe >/dev/null; fi
[ "${1:-}" = build ] && exit 0
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
# the test projects the solution holds, each by its AssemblyName
mapfile -t dlls < <(grep -oE '"[^"]*tests\\[^"]*\.vbproj"' Mediaplus.sln | tr -d '"' | tr '\\' / | while read -r p; do
  echo "$(dirname "$p")/bin/Debug/$(grep -oP '(?<=<AssemblyName>)[^<]+' "$p").dll"; done)
if [ ${#dlls[@]} -eq 0 ]; then echo "0 passed, 0 failed"; exit 1; fi
set +e
xvfb-run -a mono "$runner" "${dlls[@]}" -noappdomain -parallel none 2>&1 | tee /tmp/xunit-$$.log
set -e
sum() { grep -oE "$1: +[0-9]+" /tmp/xunit-$$.log | awk '{s+=$2} END {print s+0}'; }
total=$(sum Total); failed=$(sum Failed); errors=$(sum Errors); skipped=$(sum Skipped)
rm -f /tmp/xunit-$$.log
failed=$((failed + errors))
echo "$((total - failed - skipped)) passed, $failed failed, $skipped skipped"
[ "$failed" -eq 0 ] && [ "$total" -gt 0 ]
