#!/usr/bin/env bash
# Builds everything, then runs every test assembly with xunit's console runner under Mono.
# The last line counts the tests of all assemblies: "N passed, N failed".
set -u
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build Soltezo.slnx -c Release -v q -nologo || exit 1
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
passed=0 failed=0 status=0
for dll in 001_SoltezoInverter/tests/bin/Release/net48/SoltezoInverter.Tests.dll \
           002_SoltezoModbusComm/tests/bin/Release/net48/SoltezoModbusComm.Tests.dll; do
  # The serial line's modem-line stand-in, where the tests have one beside them.
  preload=$(cd "$(dirname "$dll")" && pwd)/libptyioctl.so
  [ -f "$preload" ] || preload=
  out=$(LD_PRELOAD=$preload mono "$runner" "$dll" -noshadow 2>&1) || status=1
  echo "$out"
  summary=$(echo "$out" | grep -E '^ +[^ ]+ +Total: [0-9]+' | tail -1)
  [ -n "$summary" ] || { status=1; continue; }
  count() { echo "$summary" | grep -Eo "$1: [0-9]+" | grep -Eo '[0-9]+' || echo 0; }
  total=$(count Total) errors=$(count Errors) fails=$(count Failed) skipped=$(count Skipped)
  passed=$((passed + total - errors - fails - skipped))
  failed=$((failed + errors + fails))
done
echo "$passed passed, $failed failed"
[ "$failed" -eq 0 ] && exit $status || exit 1
