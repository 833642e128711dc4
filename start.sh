#!/usr/bin/env bash
# Starts one program after ./test.sh has built it:
#   ./start.sh icon ARGS...   the icon command
#   ./start.sh service        PowerBiosServer in the service host, on an empty event log
#   ./start.sh panel          the ICon tray panel (needs the service; $DISPLAY, or Xvfb)
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
program=$1
shift
# The service and the panel meet in Mono's local event log (its default one stores nothing).
export MONO_EVENTLOG_TYPE=${MONO_EVENTLOG_TYPE:-local:/tmp/PowerBiosServer/eventlog}
eventlog=${MONO_EVENTLOG_TYPE#local:}
case "$program" in
  icon) exec mono "$here/001_ICon/src/icon/bin/Release/net48/icon.exe" "$@" ;;
  service)
    # Mono's local log refuses ModifyOverflowPolicy, so the constructor cannot clear
    # PowerBiosServerLog: start on empty logs, as the constructor means to.
    rm -rf "$eventlog/OutLog" "$eventlog/PowerBiosServerLog"
    exec mono "$here/stubs/ServiceHost/bin/Release/net48/ServiceHost.exe" "$here/002_PowerBiosServer/src/bin/Release/net48/PowerBiosServer.exe" ;;
  panel)
    cd "$here/001_ICon/src/ICon/bin/Release/net48"
    if [ -n "${DISPLAY:-}" ]; then exec mono ICon.exe; else exec xvfb-run -a mono ICon.exe; fi ;;
  *) echo "usage: $0 icon ARGS... | service | panel" >&2; exit 2 ;;
esac
