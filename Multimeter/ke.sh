#!/bin/sh
# Starts the KE Multimeter (Visual Basic WinForms) under Mono, building it first if needed.
# Needs a display (under Xvfb: xvfb-run -a sh Multimeter/ke.sh). For a serial port, start the
# device stand-in first (stubs/KEDevice/start.sh): MSCOMM_PORT then defaults to its pty ($KE_PORT).
cd "$(dirname "$0")" || exit 1
. ./ke-locale.sh
exe=src/bin/Debug/net48/App.exe
[ -f "$exe" ] || dotnet build src/App.vbproj || exit 1
port=${KE_PORT:-/tmp/ke-port}
if [ -z "$MSCOMM_PORT" ] && [ -e "$port" ]; then export MSCOMM_PORT=$port; fi
exec mono "$exe" "$@"
