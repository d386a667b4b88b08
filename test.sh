#!/usr/bin/env bash
# Starts everything as start.sh does, runs every test, stops what it started and ends with
# a line "N passed, N failed".
ROOT=$(cd "$(dirname "$0")" && pwd)
RUN=$ROOT/.run
export MONO_IOMAP=all DOTNET_CLI_TELEMETRY_OPTOUT=1 DOTNET_NOLOGO=1

# Stops only what this run started: the services whose pid files are new.
stop() {
  for f in "$RUN"/*.pid; do
    [ -f "$f" ] || continue
    case " $before " in *" $f "*) continue ;; esac
    pkill -P "$(cat "$f")" 2>/dev/null; kill "$(cat "$f")" 2>/dev/null; rm -f "$f"
  done
  [ -z "$pg_before" ] && [ -f "$RUN/postgres.started" ] && pg_ctlcluster "$(cat "$RUN/postgres.started")" main stop && rm -f "$RUN/postgres.started"
}
trap stop EXIT

mkdir -p "$RUN"
before=$(echo "$RUN"/*.pid)
pg_before=$(ls "$RUN/postgres.started" 2>/dev/null)
# The tests run on a database of their own, made anew from db/schema.sql for each run.
sed -e 's/^Database=.*/Database=ers_test/' -e "s|^Schema=.*|Schema=$ROOT/db/schema.sql|" "$ROOT/stubs/SqlServer/SqlServer.settings" > "$RUN/test.settings"
if command -v pg_lsclusters >/dev/null && [ -n "$(pg_lsclusters -h | awk '$2=="main"')" ]; then
  PGVER=$(pg_lsclusters -h | awk '$2=="main" {print $1; exit}')
  if ! (echo > /dev/tcp/127.0.0.1/5432) 2>/dev/null; then
    pg_ctlcluster "$PGVER" main start && echo "$PGVER" > "$RUN/postgres.started"
  fi
  runuser -u postgres -- dropdb --if-exists ers_test
fi
export SQLSERVER_SETTINGS=$RUN/test.settings
bash "$ROOT/start.sh" || { echo "0 passed, 1 failed"; exit 1; }
dotnet test "$ROOT/tests/SyraBex.Tests.vbproj" -nologo 2>&1 | tee "$RUN/test.log"
status=${PIPESTATUS[0]}
passed=$(grep -oE 'Passed: +[0-9]+' "$RUN/test.log" | tail -1 | grep -oE '[0-9]+')
failed=$(grep -oE 'Failed: +[0-9]+' "$RUN/test.log" | tail -1 | grep -oE '[0-9]+')
[ -n "$passed$failed" ] || failed=1
echo "${passed:-0} passed, ${failed:-0} failed"
exit $status
