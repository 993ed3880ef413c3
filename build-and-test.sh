#!/usr/bin/env bash
# Builds both parts and runs every test under Mono, with a display from Xvfb when none is set.
# Ends with the line "N passed, N failed"; exits non-zero when the build or any test fails.
set -uo pipefail
cd "$(dirname "$0")"
dotnet build HTMP3L.slnx || exit 1
runner=${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe
run=(env MONO_IOMAP=all mono "$runner" HTMP3L.Library/tests/bin/Debug/net48/HTMP3L.Library.Tests.dll
     HTMP3L/tests/bin/Debug/net48/HTMP3L.Tests.dll -noappdomain)
if [ -z "${DISPLAY:-}" ]; then run=(xvfb-run -a "${run[@]}"); fi
output=$("${run[@]}" 2>&1)
status=$?
echo "$output"
echo "$output" | awk '/Total: [0-9]+, Errors: [0-9]+, Failed: [0-9]+, Skipped: [0-9]+/ {
    gsub(",", ""); for (i = 1; i < NF; i++) { if ($i == "Total:") t += $(i+1); if ($i == "Errors:" || $i == "Failed:") f += $(i+1); if ($i == "Skipped:") s += $(i+1) }
    n++ } END { print t - f - s " passed, " f " failed"; exit (n == 2 ? 0 : 1) }' || status=1
exit $status
