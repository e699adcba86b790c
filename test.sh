#!/usr/bin/env bash
# Builds every project and runs every test assembly under Mono.
# The last line is "N passed, N failed" over all of them; exits 1 on a failed test or a failed build.
set -uo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build pollerLink.sln -c Release -nologo -v q -clp:ErrorsOnly || { echo "0 passed, 1 failed"; exit 1; }
runner="$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
bash tests/db.sh || { echo "0 passed, 1 failed"; exit 1; }
if [ -z "${DISPLAY:-}" ]; then
  Xvfb :77 -nolisten tcp >/dev/null 2>&1 & xvfb=$!
  trap 'kill $xvfb 2>/dev/null' EXIT
  export DISPLAY=:77
  for i in $(seq 50); do [ -e /tmp/.X11-unix/X77 ] && break; sleep 0.2; done
fi
results=.testresults
rm -rf "$results"; mkdir -p "$results"
passed=0; failed=0
for dll in tests/*/bin/Release/net48/*Tests.dll; do
  name=$(basename "$dll" .dll)
  timeout 1200 mono "$runner" "$dll" -noshadow -noappdomain -parallel none -xml "$results/$name.xml"
  line=$(grep -o '<assembly [^>]*' "$results/$name.xml" 2>/dev/null | head -1)
  p=$(sed -n 's/.* passed="\([0-9]*\)".*/\1/p' <<<"$line"); f=$(sed -n 's/.* failed="\([0-9]*\)".*/\1/p' <<<"$line")
  [ -n "$p" ] || { p=0; f=1; echo "$name: no results"; }
  passed=$((passed + p)); failed=$((failed + f))
done
echo "$passed passed, $failed failed"
[ "$failed" -eq 0 ]
