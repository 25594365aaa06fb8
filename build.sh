#!/usr/bin/env bash
# Builds every part of the solution and runs the xunit tests under Mono.
#   bash build.sh          build + test
#   bash build.sh build    build only
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
# no build server stays behind the build (MSBuild nodes, the compiler server)
dotnet build Mediaplus.sln -nologo -v:q -clp:ErrorsOnly -nodeReuse:false -p:UseSharedCompilation=false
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
# A native crash ends Mono at once rather than waiting on a debugger it attaches for its report.
export MONO_DEBUG=no-gdb-backtrace
# one process per test assembly: the parts find their folders from where their assembly was loaded
crashed=0
for dll in "${dlls[@]}"; do
  name=$(basename "$dll" .dll)
  for attempt in 1 2; do
    # the Office stand-ins of an earlier run end with it (each watches its test process); a run
    # waits, at most 2 minutes, until none is left, since the components count them by name
    for _ in $(seq 120); do ps -eo comm= | grep -qxE 'EXCEL|WINWORD|POWERPNT|OUTLOOK|MSACCESS' || break; sleep 1; done
    # each run is bounded: a run still going after TEST_TIMEOUT seconds is ended with its children
    timeout -k 10 "${TEST_TIMEOUT:-300}" xvfb-run -a -s "-screen 0 1280x1024x24" mono "$runner" "$dll" -noappdomain -parallel none -verbose > /tmp/xunit-one-$$.log 2>&1
    rc=$?
    # Mono itself (libgdiplus/pango under Xvfb) now and then dies in native code or stops: such a
    # run, and only such a run (no summary), is run once more; test failures are never run again.
    if [ $rc -eq 0 ] || grep -qE "Total: +[0-9]+" /tmp/xunit-one-$$.log || [ $attempt -eq 2 ]; then break; fi
    echo "!! $name: the runner $([ $rc -eq 124 ] || [ $rc -eq 137 ] && echo "timed out" || echo "died ($rc)") before its summary; running it once more"
    tail -n 5 /tmp/xunit-one-$$.log
  done
  cat /tmp/xunit-one-$$.log >> /tmp/xunit-$$.log
  summary=$(grep -E "Total: +[0-9]+" /tmp/xunit-one-$$.log | sed 's/^ *//')
  if [ -n "$summary" ]; then echo "$summary"; else echo "!! $name: the runner ended with $rc and no summary"; crashed=$((crashed + 1)); fi
  # a failing or crashed run is shown whole (-verbose: each test as it starts and ends)
  if [ $rc -ne 0 ]; then cat /tmp/xunit-one-$$.log; fi
done
set -e
sum() { grep -oE "$1: +[0-9]+" /tmp/xunit-$$.log | awk '{s+=$2} END {print s+0}'; }
total=$(sum Total); failed=$(sum Failed); errors=$(sum Errors); skipped=$(sum Skipped)
rm -f /tmp/xunit-$$.log /tmp/xunit-one-$$.log
failed=$((failed + errors + crashed))
echo "$((total - failed - skipped)) passed, $failed failed, $skipped skipped"
[ "$failed" -eq 0 ] && [ "$total" -gt 0 ]
