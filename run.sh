#!/usr/bin/env bash
# ./run.sh test   builds the program and runs the tests.
# ./run.sh start  builds the program and starts it.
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

case "${1:-}" in
  test)
    dotnet test tests/YoyakuUnMatchDel.Tests.vbproj
    ;;
  start)
    dotnet build src/YoyakuUnMatchDel.vbproj -nologo -v q
    # The Access sample beside the program, made from the seed when missing.
    bin=src/bin/Debug/net48
    [ -f "$bin/Sp_dbv50.mdb" ] || sqlite3 "$bin/Sp_dbv50.mdb" < stubs/seed.sql
    # The program works in sandbox/: C:\Backup is a folder of that name there.
    mkdir -p sandbox && cd sandbox
    mono "$top/src/bin/Debug/net48/YoyakuUnMatchDel.exe"
    ;;
  *)
    echo "usage: ./run.sh test|start" >&2
    exit 2
    ;;
esac
