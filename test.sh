#!/usr/bin/env bash
# Builds every project in CTSIPC.sln, then runs each tests/*.Tests project under Mono (with a
# virtual display for the forms) and closes with one "N passed, N failed" line.
set -uo pipefail
cd "$(dirname "$0")"
dotnet build CTSIPC.sln -c Release -nologo -v q || exit 1
export MONO_IOMAP=all
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe"
total=0; failed=0; rc=0
for dll in tests/*/bin/Release/net48/*.Tests.dll; do
  log=$(mktemp)
  xvfb-run -a mono "$runner" "$dll" -noshadow 2>&1 | tee "$log"
  [ "${PIPESTATUS[0]}" -eq 0 ] || rc=1
  line=$(grep -E 'Total: [0-9]+' "$log" | tail -1)
  [ -n "$line" ] || rc=1
  t=$(sed -E 's/.*Total: ([0-9]+).*/\1/' <<<"$line"); f=$(sed -E 's/.*Failed: ([0-9]+).*/\1/' <<<"$line")
  e=$(sed -E 's/.*Errors: ([0-9]+).*/\1/' <<<"$line")
  total=$((total + ${t:-0})); failed=$((failed + ${f:-0} + ${e:-0}))
  rm -f "$log"
done
echo "$((total - failed)) passed, $failed failed"
[ "$failed" -eq 0 ] && [ "$total" -gt 0 ] && exit $rc
exit 1
