#!/usr/bin/env bash
# Builds the solution and runs every test assembly under Mono; the last line is "N passed, N failed".
# The stand-ins the tests need (Xvfb with openbox, the SQL Server and XML-DA stand-ins) are started by .ci/run from
# the repository root, their working directory. xunit runs each assembly in its own folder; tests that share
# C:\x paths (./C:/x under Mono) with the SQL Server stand-in set the repository root as working directory.
set -u
cd "$(dirname "$0")/.."
dotnet build BioCommand.slnx -nologo -v q || { echo "0 passed, 1 failed"; exit 1; }
runner=$(ls "${NUGET_PACKAGES:-$HOME/.nuget/packages}"/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe)
passed=0; failed=0
for dll in Tests/*/bin/Debug/net48/*.Tests.dll; do
  out=$(MONO_IOMAP=all timeout 900 mono "$runner" "$dll" -noshadow -noappdomain 2>&1)
  echo "$out"
  line=$(echo "$out" | grep -E '^ *[^ ]+ +Total: [0-9]+' | tail -1)
  if [ -z "$line" ]; then failed=$((failed+1)); continue; fi
  t=$(echo "$line" | sed -E 's/.*Total: ([0-9]+).*/\1/'); e=$(echo "$line" | sed -E 's/.*Errors: ([0-9]+).*/\1/')
  f=$(echo "$line" | sed -E 's/.*Failed: ([0-9]+).*/\1/'); s=$(echo "$line" | sed -E 's/.*Skipped: ([0-9]+).*/\1/')
  passed=$((passed+t-f-s)); failed=$((failed+f+e))
done
echo "$passed passed, $failed failed"
[ "$failed" -eq 0 ]
