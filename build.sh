#!/usr/bin/env bash
# Builds every part of the solution (and the native stand-ins) and runs all tests under Mono.
# Ends with one line "N passed, N failed"; exits non-zero when the build or a test fails.
set -u
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build EnterpriseApplications.slnx || exit 1

runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
out=bin/Debug/net48
# The label web service's stand-in answers the .zpl jobs while the tests run.
labelary=""
if ! curl -s -o /dev/null -m 2 http://api.labelary.com/; then
  mono stubs/labelary/$out/Labelary.exe > /tmp/labelary.log 2>&1 &
  labelary=$!
  for i in $(seq 20); do curl -s -o /dev/null -m 2 http://api.labelary.com/ && break; sleep 1; done
fi
passed=0 failed=0
for t in 001_DocInfoNET/Tests/$out/DocInfoNET.Tests.dll 002_ABCHelper/Tests/$out/ABCHelper.Tests.dll 003_TaskLauncher/Tests/$out/TaskLauncher.Tests.dll; do
  xml=$(mktemp)
  # Mono's runner now and then hangs after the tests, while it unloads their domain and before it
  # writes the results: such a run is ended and run again.
  for try in 1 2 3; do
    timeout -k 10 300 mono "$runner" "$t" -noshadow -xml "$xml" && break
    [ $? -eq 124 ] || break
  done
  p=$(grep -o '<assembly [^>]*' "$xml" | grep -o ' passed="[0-9]*"' | grep -o '[0-9]*')
  f=$(grep -o '<assembly [^>]*' "$xml" | grep -o ' failed="[0-9]*"' | grep -o '[0-9]*')
  e=$(grep -o '<assembly [^>]*' "$xml" | grep -o ' errors="[0-9]*"' | grep -o '[0-9]*')
  [ -n "$p" ] || { p=0; f=$((${f:-0} + 1)); }
  passed=$((passed + p)); failed=$((failed + ${f:-0} + ${e:-0}))
  rm -f "$xml"
done
[ -n "$labelary" ] && kill "$labelary"
echo "$passed passed, $failed failed"
[ "$failed" -eq 0 ]
