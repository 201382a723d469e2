#!/usr/bin/env bash
# Builds everything and runs the tests under Mono; the last line reads "N passed, N failed".
set -uo pipefail
cd "$(dirname "$0")"
dotnet build bravania.slnx -nologo -v q || exit 1
out=$(mono ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe tests/bin/Debug/net48/bravania.Tests.dll 2>&1)
rc=$?
echo "$out"
total=$(echo "$out" | sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\).*/\1 \2 \3/p' | tail -1)
set -- $total
echo "$(( ${1:-0} - ${2:-0} - ${3:-0} )) passed, $(( ${2:-0} + ${3:-0} )) failed"
exit $rc
