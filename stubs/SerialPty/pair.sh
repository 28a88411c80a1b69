#!/usr/bin/env bash
# Stand-in for a serial cable: builds libserialpty.so (the modem-line ioctls of a pty, for LD_PRELOAD) and, given
# DIR and COMn, starts a socat pty pair in the background: DIR/COMn is the program's end (Mono opens "COMn" relative
# to its working directory), DIR/COMn.dev the device's end. Prints "SOCAT_PID=... PEER=... PRELOAD=..." for eval.
# With no arguments it only builds the library.
set -euo pipefail
HERE=$(cd "$(dirname "$0")" && pwd)
[ "$HERE/libserialpty.so" -nt "$HERE/serialpty.c" ] || gcc -shared -fPIC -O2 -o "$HERE/libserialpty.so" "$HERE/serialpty.c" -ldl
[ $# -ge 2 ] || exit 0
DIR=$(cd "$1" && pwd); COM=$2
rm -f "$DIR/$COM" "$DIR/$COM.dev"
socat pty,raw,echo=0,link="$DIR/$COM" pty,raw,echo=0,link="$DIR/$COM.dev" >/dev/null 2>&1 &
PID=$!
for _ in $(seq 50); do [ -e "$DIR/$COM" ] && [ -e "$DIR/$COM.dev" ] && break; sleep 0.1; done
echo "SOCAT_PID=$PID PEER=$DIR/$COM.dev PRELOAD=$HERE/libserialpty.so"
