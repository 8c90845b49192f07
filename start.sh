#!/usr/bin/env bash
# Starts the program in the background: the SQL Server stand-in (stubs/SqlServer) with the schema
# and the sample data. "./start.sh stop" stops what it started.
# Environment: BQ_RUN (folder for the database, logs and pids; default ./run), BQ_SQL_PORT (default 14330),
# BQ_SAMPLE (data script loaded into a new database; default stubs/SqlServer/SampleData.sql, empty for none).
set -e
cd "$(dirname "$0")"
ROOT=$PWD
RUN=${BQ_RUN:-$ROOT/run}
SQL_PORT=${BQ_SQL_PORT:-14330}
SAMPLE=${BQ_SAMPLE-$ROOT/stubs/SqlServer/SampleData.sql}
export MONO_IOMAP=all

if [ "$1" = stop ]; then
  [ -f "$RUN/pids" ] && kill $(cat "$RUN/pids") 2>/dev/null || true
  rm -f "$RUN/pids"
  exit 0
fi

mkdir -p "$RUN"
SQLDLL=$ROOT/stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll
[ -f "$SQLDLL" ] || dotnet build -v q "$ROOT/stubs/SqlServer/SqlServer.vbproj" >/dev/null

wait_port() {
  for _ in $(seq 1 150); do
    (exec 3<>/dev/tcp/127.0.0.1/$1) 2>/dev/null && return 0
    sleep 0.2
  done
  echo "nothing answers on port $1" >&2
  return 1
}

dotnet "$SQLDLL" "$SQL_PORT" "$RUN/bq.sqlite" "$ROOT/003_WebSuite/src/Setting/BQDatabase.sql" $SAMPLE \
  >"$RUN/sqlserver.log" 2>&1 &
echo $! >>"$RUN/pids"
wait_port "$SQL_PORT"
echo "SQL Server stand-in on 127.0.0.1:$SQL_PORT (database $RUN/bq.sqlite)"
