#!/usr/bin/env bash
# Builds the program and its tests, then runs the tests under Mono inside a private network namespace
# (the program sends to a Livewire multicast group; no packet may leave the machine).
# Ends with the line "N passed, N failed".
set -uo pipefail
cd "$(dirname "$0")/.."
dotnet build tests/RemotePlayServer.Tests -nologo -v q || exit 1
packages=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
runner="$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
out=$(mktemp)
unshare -n bash -c "ip link set lo up; MONO_IOMAP=all mono '$runner' tests/RemotePlayServer.Tests/bin/Debug/net48/RemotePlayServer.Tests.dll -noshadow -parallel none $*" 2>&1 | tee "$out"
rc=${PIPESTATUS[0]}
summary=$(grep -E "Total: [0-9]+" "$out" | tail -1)
total=$(sed -E 's/.*Total: ([0-9]+).*/\1/' <<<"$summary")
failed=$(sed -E 's/.*Failed: ([0-9]+).*/\1/' <<<"$summary")
errors=$(sed -E 's/.*Errors: ([0-9]+).*/\1/' <<<"$summary")
skipped=$(sed -E 's/.*Skipped: ([0-9]+).*/\1/' <<<"$summary")
rm -f "$out"
if [ -z "$summary" ]; then echo "0 passed, 1 failed"; exit 1; fi
echo "$((total - failed - skipped)) passed, $((failed + errors)) failed"
exit $rc
