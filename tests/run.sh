#!/usr/bin/env bash
# Builds the solution and runs every test assembly under Mono with xunit's console runner
# (under xvfb-run, for the tests that touch Windows Forms). Ends with one line
# "N passed, N failed" over all runs; exits non-zero if the build or any test fails.
set -u
cd "$(dirname "$0")/.."
export MONO_IOMAP=all
dotnet build SolroTia.sln -nologo -v q || exit 1
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net452/xunit.console.exe"
passed=0
failed=0
for dll in tests/*/bin/Debug/net48/*.Tests.dll; do
  out=$(xvfb-run -a mono "$runner" "$dll" 2>&1)
  echo "$out"
  summary=$(grep -oE "Total: [0-9]+, Errors: [0-9]+, Failed: [0-9]+, Skipped: [0-9]+" <<<"$out" | tail -1)
  if [ -z "$summary" ]; then
    failed=$((failed + 1))
    continue
  fi
  read -r total errors fails skipped <<<"$(tr -cs '0-9' ' ' <<<"$summary")"
  passed=$((passed + total - fails - skipped))
  failed=$((failed + fails + errors))
done
echo "$passed passed, $failed failed"
[ "$failed" -eq 0 ]
