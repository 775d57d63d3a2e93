#!/usr/bin/env bash
# Starts the SQL Server stand-in on a fresh data folder (port and login as in Settings.ini) and
# runs the shared library's example against it.
set -euo pipefail
root=$(cd "$(dirname "$0")/../.." && pwd)
data=$(mktemp -d)
exec 3< <(exec mono "$root/stubs/SqlServer/bin/Debug/net48/SqlServer.exe" 14330 "$data" sa example)
server=$!
trap 'kill $server 2>/dev/null; rm -rf "$data"' EXIT
read -r -u 3 line && echo "$line"
MONO_IOMAP=all MONO_EVENTLOG_TYPE="local:$data/eventlog" \
  mono "$root/examples/SharedLibraryExample/bin/Debug/net48/SharedLibraryExample.exe"
