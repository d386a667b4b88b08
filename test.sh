#!/usr/bin/env bash
# Starts everything as start.sh does, runs every test, stops what it started and ends with
# a line "N passed, N failed".
ROOT=$(cd "$(dirname "$0")" && pwd)
RUN=$ROOT/.run
export MONO_IOMAP=all DOTNET_CLI_TELEMETRY_OPTOUT=1 DOTNET_NOLOGO=1

stop() {
  [ -f "$RUN/nginx.pid" ] && kill "$(cat "$RUN/nginx.pid")" 2>/dev/null
  for p in fastcgi sqlserver; do
    [ -f "$RUN/$p.pid" ] && pkill -P "$(cat "$RUN/$p.pid")" 2>/dev/null; [ -f "$RUN/$p.pid" ] && kill "$(cat "$RUN/$p.pid")" 2>/dev/null
    rm -f "$RUN/$p.pid"
  done
  pkill -f "fastcgi-mono-server4.exe /applications=/:$ROOT/src/" 2>/dev/null
  [ -f "$RUN/postgres.started" ] && pg_ctlcluster "$(cat "$RUN/postgres.started")" main stop && rm -f "$RUN/postgres.started"
}
trap stop EXIT

bash "$ROOT/start.sh" || { echo "0 passed, 1 failed"; exit 1; }
dotnet test "$ROOT/tests/SyraBex.Tests.vbproj" -nologo 2>&1 | tee "$RUN/test.log"
status=${PIPESTATUS[0]}
passed=$(grep -oE 'Passed: +[0-9]+' "$RUN/test.log" | tail -1 | grep -oE '[0-9]+')
failed=$(grep -oE 'Failed: +[0-9]+' "$RUN/test.log" | tail -1 | grep -oE '[0-9]+')
[ -n "$passed$failed" ] || failed=1
echo "${passed:-0} passed, ${failed:-0} failed"
exit $status
