#!/usr/bin/env bash
# Builds the solution and runs every test (the README's test command).
set -euo pipefail
cd "$(dirname "$0")/.."
export MONO_IOMAP=all
if [ -z "${DISPLAY:-}" ]; then
  Xvfb :98 -noreset -screen 0 1280x1024x24 >/dev/null 2>&1 & XPID=$!
  export DISPLAY=:98
  trap 'kill $XPID 2>/dev/null || true' EXIT
  for _ in $(seq 100); do [ -e /tmp/.X11-unix/X98 ] && break; sleep 0.1; done
fi
bash stubs/SerialPty/pair.sh
dotnet build CardSystem.slnx
LD_PRELOAD=$PWD/stubs/SerialPty/libserialpty.so dotnet test CardSystem.slnx --no-build
