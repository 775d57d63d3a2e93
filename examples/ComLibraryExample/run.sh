#!/usr/bin/env bash
# Starts the SQL Server stand-in on a fresh data folder and the JalnoRex stand-in with SylaLin's
# key and seed (ports as in Settings.ini), then runs the COM library's example against them. SylaLin
# reads %ALLUSERSPROFILE%\RalviDor\Settings.ini, so the Settings.ini beside this script is laid there.
set -euo pipefail
root=$(cd "$(dirname "$0")/../.." && pwd)
data=$(mktemp -d)
exec 3< <(exec mono "$root/stubs/SqlServer/bin/Debug/net48/SqlServer.exe" 14330 "$data" sa example)
sqlserver=$!
exec 4< <(exec mono "$root/stubs/JalnoRex/bin/Debug/net48/JalnoRex.exe" 14331 YOUR_CRYPTOGRAPHY_KEY YOUR_CRYPTOGRAPHY_SEED \
  127.0.0.1,14330 sa example ExampleStaging ExampleLive ExampleReminders)
webservice=$!
trap 'kill $sqlserver $webservice 2>/dev/null; rm -rf "$data"' EXIT
read -r -u 3 line && echo "$line"
read -r -u 4 line && echo "$line"
mkdir -p "$data/ProgramData/RalviDor"
cp "$root/examples/ComLibraryExample/Settings.ini" "$data/ProgramData/RalviDor/"
ALLUSERSPROFILE="$data/ProgramData" MONO_IOMAP=all MONO_EVENTLOG_TYPE="local:$data/eventlog" \
  mono "$root/examples/ComLibraryExample/bin/Debug/net48/ComLibraryExample.exe"
