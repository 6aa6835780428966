#!/usr/bin/env bash
# Builds the program and the tests and runs every test. Prints the closing line "N passed, N failed".
set -uo pipefail
cd "$(dirname "$0")/.."
rm -rf /tmp/heimdall-tests && mkdir -p /tmp/heimdall-tests/home/.local/share /tmp/heimdall-tests/home/.config
bash tests/servers.sh
log=$(mktemp)
dotnet test tests/Heimdall.Tests.vbproj 2>&1 | tee "$log"
status=${PIPESTATUS[0]}
summary=$(grep -E "Failed: +[0-9]+, Passed: +[0-9]+" "$log" | tail -1)
passed=$(sed -E 's/.*Passed: +([0-9]+).*/\1/' <<<"$summary")
failed=$(sed -E 's/.*Failed: +([0-9]+).*/\1/' <<<"$summary")
echo "${passed:-0} passed, ${failed:-0} failed"
rm -f "$log"
exit "$status"
