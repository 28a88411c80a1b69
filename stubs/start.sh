#!/usr/bin/env bash
# Starts one program by its part number (e.g. `bash stubs/start.sh 001`), with the stand-ins it needs,
# under Xvfb when no display is set, with MONO_IOMAP=all.
set -euo pipefail
cd "$(dirname "$0")/.."
ROOT=$PWD
export MONO_IOMAP=all
if [ -z "${DISPLAY:-}" ]; then
  Xvfb :97 -screen 0 1280x1024x24 >/dev/null 2>&1 &
  export DISPLAY=:97
  sleep 2
fi
case "${1:-}" in
  001) PROJ=001_part/src/part.vbproj; EXE=001_part/src/bin/Debug/net48/数据迁移工具.exe ;;
  *) echo "usage: bash stubs/start.sh 001"; exit 2 ;;
esac
dotnet build "$PROJ"
cd "$(dirname "$EXE")"
exec mono "$(basename "$EXE")"
