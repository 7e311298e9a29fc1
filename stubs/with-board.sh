#!/bin/bash
# Runs a command against the Breeze board stand-in (Board.vb): builds and starts the board on a
# pseudo-terminal registered in a registry of its own (.board/registry), runs the command with
# that registry and the modem-line preload (modemlines.c), and stops the board when it ends.
set -e
root=$(cd "$(dirname "$0")/.." && pwd)
run=$root/.board
rm -rf "$run" && mkdir -p "$run"
gcc -shared -fPIC -o "$run/modemlines.so" "$root/stubs/modemlines.c" -ldl
dotnet build -nologo -v q "$root/stubs/BreezeBoard.vbproj" >"$run/build.log" || { cat "$run/build.log"; exit 1; }
export MONO_REGISTRY_PATH=$run/registry BREEZE_BOARD_RECORD=$run/record.txt
mono "$root/stubs/bin/Debug/net48/BreezeBoard.exe" "$BREEZE_BOARD_RECORD" >"$run/port" &
board=$!
trap 'kill $board' EXIT
until [ -s "$run/port" ]; do kill -0 $board; sleep 0.1; done
export BREEZE_BOARD_PORT=$(cat "$run/port")
echo "Breeze board stand-in on $BREEZE_BOARD_PORT, record in $BREEZE_BOARD_RECORD"
LD_PRELOAD=$run/modemlines.so "$@"
