#!/usr/bin/env bash
# Builds every project of IXMEBEX.slnx and runs every test assembly under Mono; ends with "N passed, N failed".
set -u
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build IXMEBEX.slnx -c Debug -nologo -v minimal || exit 1
runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
passed=0; failed=0; status=0
for project in tests/*/*.*proj; do
  name=$(basename "${project%.*}")
  dll="$(dirname "$project")/bin/Debug/$name.dll"
  xml=$(mktemp)
  mono "$runner" "$dll" -noappdomain -xml "$xml" || status=1
  p=$(grep -o 'passed="[0-9]*"' "$xml" | head -1 | tr -dc 0-9); f=$(grep -o 'failed="[0-9]*"' "$xml" | head -1 | tr -dc 0-9)
  passed=$((passed + ${p:-0})); failed=$((failed + ${f:-1}))
  rm -f "$xml"
done
echo "$passed passed, $failed failed"
[ "$failed" -eq 0 ] && exit $status || exit 1
