#!/usr/bin/env bash
# Starts one program after ./test.sh has built it: ./start.sh icon ARGS...
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
program=$1
shift
case "$program" in
  icon) exec mono "$here/001_ICon/src/icon/bin/Release/net48/icon.exe" "$@" ;;
  *) echo "usage: $0 icon ARGS..." >&2; exit 2 ;;
esac
