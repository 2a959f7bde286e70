#!/usr/bin/env bash
# Builds the FTDI stand-in and the solution and runs every test assembly under Mono with xunit's
# console runner (under xvfb-run, for the tests that touch Windows Forms; not shadow-copied, so
# that AppOximetry.dll finds its stand-in beside it), against the report service stand-in
# started here on the port that the tests' App.config files name. Ends with one line
# "N passed, N failed" over all runs; exits non-zero if the build or any test fails.
set -u
cd "$(dirname "$0")/.."
export MONO_IOMAP=all LANG=C
# The program's data folder, the logs of AppOximetry and the desktop (where the tests export) go under
# a folder of this run's own.
export XDG_DATA_HOME=$(mktemp -d)
export XDG_DESKTOP_DIR=$XDG_DATA_HOME/Desktop
mkdir -p "$XDG_DESKTOP_DIR"
# The desktop's opener is the tests' stand-in, which records what it is asked to open.
export PATH="$PWD/tests/SolroTia.Tests:$PATH" XDG_OPEN_LOG=$XDG_DATA_HOME/opened
gcc -shared -fPIC -O2 -o stubs/ftd2xx/libftd2xx.so stubs/ftd2xx/ftd2xx.c || exit 1
dotnet build SolroTia.sln -nologo -v q || exit 1
dotnet build stubs/ReportService -nologo -v q || exit 1
export REPORT_SERVICE_DATA=$(mktemp -d)
dotnet stubs/ReportService/bin/Debug/net10.0/ReportService.dll --port 5081 --data "$REPORT_SERVICE_DATA" > "$REPORT_SERVICE_DATA.log" 2>&1 &
service=$!
trap 'kill $service 2>/dev/null; rm -rf "$REPORT_SERVICE_DATA" "$REPORT_SERVICE_DATA.log" "$XDG_DATA_HOME"' EXIT
for _ in $(seq 100); do
  grep -q listening "$REPORT_SERVICE_DATA.log" && break
  sleep 0.2
done
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net452/xunit.console.exe"
passed=0
failed=0
for dll in tests/*/bin/Debug/net48/*.Tests.dll; do
  # The runner runs beside the test assembly, in its own application domain, with the test
  # assembly's configuration as its own: the program reads its configuration that way.
  dir=$(dirname "$dll")
  cp "$(dirname "$runner")"/xunit.* "$dir/"
  cp "$dll.config" "$dir/xunit.console.exe.config"
  out=$(xvfb-run -a mono "$dir/xunit.console.exe" "$dll" -noshadow -noappdomain 2>&1)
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
# The serial path runs on .NET 10 against the serial oximeter stand-in (each test starts its own).
out=$(dotnet test tests/Oximetry.Tests --no-build -nologo 2>&1)
echo "$out"
summary=$(grep -oE "Failed: +[0-9]+, Passed: +[0-9]+" <<<"$out" | tail -1)
if [ -z "$summary" ]; then
  failed=$((failed + 1))
else
  read -r fails total <<<"$(tr -cs '0-9' ' ' <<<"$summary")"
  passed=$((passed + total))
  failed=$((failed + fails))
fi
echo "$passed passed, $failed failed"
[ "$failed" -eq 0 ]
