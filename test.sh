#!/usr/bin/env bash
# Builds everything, starts the SQL Server stand-in and the site with run.sh on a fresh data folder
# (.data/test), and runs the tests under Mono; the last line reads "N passed, N failed".
set -uo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all NTLM_USER_FILE="$PWD/stubs/ntlm_user_file"
dotnet build bravania.slnx -nologo -v q -clp:ErrorsOnly || exit 1
rm -rf .data/test
export DATA=.data/test
trap 'bash run.sh stop' EXIT
bash run.sh start || exit 1
# The run's output goes to a file and is shown as it comes; a run that hangs is stopped after 40 minutes.
log=$DATA/xunit.log
: > "$log"
# The tests begin when the X server answers; its own messages go to $DATA/xvfb.log.
timeout -k 10 2400 xvfb-run -a -e "$DATA/xvfb.log" sh -c 'for i in $(seq 50); do xdpyinfo >/dev/null 2>&1 && break; sleep 0.2; done; exec "$@"' sh \
  mono ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe tests/bin/Debug/net48/bravania.Tests.dll -verbose >> "$log" 2>&1 &
tail -n +1 -f --pid=$! "$log"
wait $!
rc=$?
set -- $(sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\), Skipped: \([0-9]*\).*/\1 \2 \3 \4/p' "$log" | tail -1)
echo "$(( ${1:-0} - ${2:-0} - ${3:-0} - ${4:-0} )) passed, $(( ${2:-0} + ${3:-0} )) failed"
exit $rc
