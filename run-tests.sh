#!/usr/bin/env bash
# Installs what is missing (Mono from Debian's packages), builds, and runs the tests under Mono.
set -euo pipefail
cd "$(dirname "$0")"
command -v mono >/dev/null || { apt-get update && apt-get install -y mono-complete; }
dotnet build tests/VSDDataLayer.Tests -c Release -nologo -v q -clp:"ErrorsOnly;NoSummary"
runner="$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
out=$(mktemp)
status=0
MONO_IOMAP=all mono "$runner" tests/VSDDataLayer.Tests/bin/Release/net48/VSDDataLayer.Tests.dll -noshadow 2>&1 | tee "$out" || status=$?
read -r total errors failed skipped < <(sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\), Skipped: \([0-9]*\).*/\1 \2 \3 \4/p' "$out" | tail -1)
rm -f "$out"
echo "tests: $((total - errors - failed - skipped)) passed, $((errors + failed)) failed, $skipped skipped"
[ "$status" -eq 0 ] && [ "$((errors + failed))" -eq 0 ] && [ "$total" -gt 0 ]
