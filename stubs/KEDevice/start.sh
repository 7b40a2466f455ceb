#!/bin/sh
# Starts the device stand-in on a socat pty pair, building it first if needed. The program's end
# of the pair is $KE_PORT (default /tmp/ke-port; Multimeter/ke.sh then sets MSCOMM_PORT to it),
# the device's end $KE_PORT.dev. Type "U 12.5" or "I 0.3" to change the simulated voltage or
# current; Ctrl-C ends both.
cd "$(dirname "$0")" || exit 1
port=${KE_PORT:-/tmp/ke-port}
exe=bin/Debug/net48/KEDevice.exe
[ -f "$exe" ] || dotnet build KEDevice.vbproj || exit 1
socat pty,raw,echo=0,link="$port" pty,raw,echo=0,link="$port.dev" &
socat=$!
trap 'kill $socat' EXIT
trap 'exit 130' INT TERM
while [ ! -e "$port.dev" ]; do sleep 0.1; done
echo "The program's serial port: MSCOMM_PORT=$port"
mono "$exe" "$port.dev"
