#!/usr/bin/env bash
# ./run.sh test   builds the program and runs the tests.
# ./run.sh start  builds the program and starts it, with the SQL Server stand-in.
# Both use the current DISPLAY, or a new Xvfb with the openbox window manager when none is set.
set -eu
cd "$(dirname "$0")"
top=$PWD
pids=()
trap 'kill "${pids[@]}" 2>/dev/null || true' EXIT

if [ -z "${DISPLAY:-}" ]; then
  n=99
  while [ -e "/tmp/.X$n-lock" ]; do n=$((n + 1)); done
  export DISPLAY=:$n
  Xvfb "$DISPLAY" -screen 0 1280x900x24 -nolisten tcp >/dev/null 2>&1 & pids+=($!)
  sleep 2
  openbox >/dev/null 2>&1 & pids+=($!)
fi

# The SQL Server stand-in, started in the current folder: its databases are the files
# mssql/<instance>/<name>.mdf there, made from the seeds when missing.
standin() {
  dotnet build "$top/stubs/SqlServer/SqlServer.vbproj" -nologo -v q
  mkdir -p mssql/SCHOOLPRO mssql/SQLEXPRESS
  for db in SCHOOLPRO/Sp_dbv60sql SQLEXPRESS/Sp_dbv50sql; do
    [ -f "mssql/$db.mdf" ] || sqlite3 "mssql/$db.mdf" < "$top/stubs/seed.sql"
  done
  for db in SCHOOLPRO/未返却図書60sql SQLEXPRESS/未返却図書sql; do
    [ -f "mssql/$db.mdf" ] || sqlite3 "mssql/$db.mdf" < "$top/stubs/seed_mihenkyaku.sql"
  done
  mono "$top/stubs/SqlServer/bin/Debug/net48/SqlServer.exe" & pids+=($!)
  sleep 2
  kill -0 $! || { echo "The SQL Server stand-in did not start (UDP 1434 in use?)" >&2; exit 1; }
}

case "${1:-}" in
  test)
    dotnet build tests/YoyakuUnMatchDel.Tests.vbproj -nologo -v q
    cd tests/bin/Debug/net48 && standin && cd "$top"
    dotnet test tests/YoyakuUnMatchDel.Tests.vbproj --no-build
    ;;
  start)
    dotnet build src/YoyakuUnMatchDel.vbproj -nologo -v q
    # The Access sample beside the program, made from the seed when missing.
    bin=src/bin/Debug/net48
    [ -f "$bin/Sp_dbv50.mdb" ] || sqlite3 "$bin/Sp_dbv50.mdb" < stubs/seed.sql
    # The program and the stand-in work in sandbox/: C:\Backup is a folder of that name there.
    mkdir -p sandbox && cd sandbox
    standin
    PATH="$top/stubs:$PATH" mono "$top/src/bin/Debug/net48/YoyakuUnMatchDel.exe"
    ;;
  *)
    echo "usage: ./run.sh test|start" >&2
    exit 2
    ;;
esac
