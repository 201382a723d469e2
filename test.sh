#!/usr/bin/env bash
# Builds everything, starts the SQL Server stand-in on a fresh data folder (.data/test) with the
# database loaded, and runs the tests under Mono; the last line reads "N passed, N failed".
set -uo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all NTLM_USER_FILE="$PWD/stubs/ntlm_user_file"
dotnet build bravania.slnx -nologo -v q || exit 1
sql="dotnet stubs/sqlserver/bin/Debug/net10.0/sqlserver.dll"
rm -rf .data/test
# The database file as the setup lays it at c:\sql\bravania18_data.mdf; the tests install it.
$sql .data/test --script 'c:\sql\bravania18_data.mdf' 002_DBCustomAction/src/bravania18.sql || exit 1
$sql .data/test --stop-after 3000 > .data/sqlserver.log 2>&1 &
server=$!
trap 'kill $server 2>/dev/null' EXIT
for i in $(seq 50); do (exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null && break; sleep 0.2; done
kill -0 $server 2>/dev/null || { cat .data/sqlserver.log; exit 1; }
out=$(xvfb-run -a mono ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe tests/bin/Debug/net48/bravania.Tests.dll 2>&1)
rc=$?
echo "$out"
set -- $(echo "$out" | sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\), Skipped: \([0-9]*\).*/\1 \2 \3 \4/p' | tail -1)
echo "$(( ${1:-0} - ${2:-0} - ${3:-0} - ${4:-0} )) passed, $(( ${2:-0} + ${3:-0} )) failed"
exit $rc
