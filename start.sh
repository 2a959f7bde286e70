#!/usr/bin/env bash
# Builds SolroTia and its stand-ins, starts the report service stand-in on 127.0.0.1:5080 (its
# data in $REPORT_SERVICE_DATA, by default ~/.local/share/SolroTiaReportService) and then the
# program under Mono with the stand-ins beside it. Arguments go to the program (-dev: test
# oximeter). Stops the service when the program ends.
set -eu
cd "$(dirname "$0")"
export MONO_IOMAP=all LANG=C
gcc -shared -fPIC -O2 -o stubs/ftd2xx/libftd2xx.so stubs/ftd2xx/ftd2xx.c
dotnet build SolroTia.sln -nologo -v q
dotnet build stubs/ReportService -nologo -v q
data=${REPORT_SERVICE_DATA:-$HOME/.local/share/SolroTiaReportService}
log=$(mktemp)
dotnet stubs/ReportService/bin/Debug/net10.0/ReportService.dll --port 5080 --data "$data" > "$log" 2>&1 &
service=$!
config=$(mktemp)
trap 'kill $service 2>/dev/null || true; rm -f "$log" "$config"' EXIT
for _ in $(seq 100); do
  grep -q listening "$log" && break
  # A service already running on the port (another start's) serves this copy too.
  kill -0 $service 2>/dev/null || break
  sleep 0.2
done
app=src/SolroTia/bin/Debug/net48
# Copies a file that differs, replacing it rather than writing into the one that a running copy
# holds open; an unchanged one stays, so the running copy keeps its name.
place() { cmp -s "$1" "$2" || cp --remove-destination "$1" "$2"; }
for file in libftd2xx.so AppOximetry.dll.config recordings.txt; do
  place stubs/ftd2xx/$file "$app/$file"
done
# Mono's own configuration with the stand-in's map added.
{ grep -v '</configuration>' /etc/mono/config; cat stubs/ftd2xx/mono.config; echo '</configuration>'; } > "$config"
# Mono names another process after its executable, so the runtime runs under the program's
# name, as the program looks for its other copies by it.
place "$(readlink -f "$(command -v mono)")" "$app/SolroTia"
MONO_CONFIG="$config" "$app/SolroTia" "$app/SolroTia.exe" "$@"
