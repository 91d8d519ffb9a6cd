#!/usr/bin/env bash
# Builds the solution and every test project under tests/, runs each under Mono with xunit's
# console runner, and ends with one line "N passed, F failed". Exits non-zero on any failure.
set -u
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build Advantage.sln -nologo -v q -clp:NoSummary || exit 1
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
passed=0; failed=0; status=0
for proj in tests/*Tests/*.vbproj; do
  name=$(basename "$proj" .vbproj)
  dir=$(dirname "$proj")
  dotnet build "$proj" -nologo -v q -clp:NoSummary >/dev/null || { echo "build failed: $proj"; status=1; failed=$((failed+1)); continue; }
  [ -f "$dir/before-tests.sh" ] && { bash "$dir/before-tests.sh" || { status=1; failed=$((failed+1)); continue; }; }
  out=$(timeout 600 xvfb-run -a mono "$runner" "$dir/bin/Debug/$name.dll" 2>&1); rc=$?
  # A run that ends with no summary crashed in native code (libgdiplus under load) or hung: run it once more.
  if ! echo "$out" | grep -qE "^\s+$name\s+Total:"; then
    echo "$out" | tail -5; echo "$name: no summary, running it again"
    out=$(timeout 600 xvfb-run -a mono "$runner" "$dir/bin/Debug/$name.dll" 2>&1); rc=$?
  fi
  [ -f "$dir/after-tests.sh" ] && bash "$dir/after-tests.sh"
  echo "$out"
  line=$(echo "$out" | grep -E "^\s+$name\s+Total:" | tail -1)
  if [ -z "$line" ]; then status=1; failed=$((failed+1)); continue; fi
  t=$(echo "$line" | sed -E 's/.*Total: ([0-9]+).*/\1/')
  e=$(echo "$line" | sed -E 's/.*Errors: ([0-9]+).*/\1/')
  f=$(echo "$line" | sed -E 's/.*Failed: ([0-9]+).*/\1/')
  s=$(echo "$line" | sed -E 's/.*Skipped: ([0-9]+).*/\1/')
  passed=$((passed + t - f - s)); failed=$((failed + f + e))
  [ $rc -ne 0 ] && status=1
done
echo "$passed passed, $failed failed"
[ $failed -eq 0 ] && [ $status -eq 0 ]
