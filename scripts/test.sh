#!/usr/bin/env bash
# Installs what is missing, builds every part and the tests, and runs the tests under Mono.
# The tests get a registry, an event log, a home and a temporary folder of their own under .test/.
set -euo pipefail
root=$(cd "$(dirname "$0")/.." && pwd)
cd "$root"
bash scripts/install.sh
dotnet build Enterprise.slnx -nologo -v q -clp:ErrorsOnly
work="$root/.test"
rm -rf "$work" && mkdir -p "$work/home" "$work/registry" "$work/eventlog" "$work/tmp"
runner=$(ls -d "${NUGET_PACKAGES:-$HOME/.nuget/packages}"/xunit.runner.console/2.9.3/tools/net48)/xunit.console.exe
set +e
HOME="$work/home" TMPDIR="$work/tmp" MONO_REGISTRY_PATH="$work/registry" MONO_EVENTLOG_TYPE="local:$work/eventlog" \
  MONO_IOMAP=all PATH="$root/stubs:$PATH" \
  mono "$runner" tests/bin/Debug/net48/Tests.dll -noshadow -parallel none | tee "$work/results.txt"
status=${PIPESTATUS[0]}
set -e
summary=$(grep -E "Total: [0-9]+" "$work/results.txt" | tail -1)
total=$(sed -E 's/.*Total: ([0-9]+).*/\1/' <<<"$summary")
failed=$(sed -E 's/.*Failed: ([0-9]+).*/\1/' <<<"$summary")
errors=$(sed -E 's/.*Errors: ([0-9]+).*/\1/' <<<"$summary")
skipped=$(sed -E 's/.*Skipped: ([0-9]+).*/\1/' <<<"$summary")
echo "$((total - failed - skipped)) passed, $((failed + errors)) failed"
exit "$status"
