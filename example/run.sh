#!/usr/bin/env bash
# Runs the example against the SQL Server stand-in, starting the stand-in if it is not running:
#   bash example/run.sh GetVersion
#   bash example/run.sh GetUserID Admin 1234
set -euo pipefail
here="$(cd "$(dirname "$0")" && pwd)"
if ! (exec 3<>/dev/tcp/127.0.0.1/14330) 2>/dev/null; then
  bash "$here/../stubs/SqlServerStandIn/start.sh"
fi
command -v mono >/dev/null || { apt-get update && apt-get install -y mono-complete; }
out=$(dotnet build "$here" -c Release -nologo -v q -clp:ErrorsOnly) || { echo "$out" >&2; exit 1; }
MONO_IOMAP=all mono "$here/bin/Release/net48/VSDExample.exe" "$@"
