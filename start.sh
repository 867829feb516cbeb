#!/usr/bin/env bash
# Starts the program with its stand-ins: builds when needed, prepares the working folder run/
# (the handheld's serial port COM3 and scanner pipe SCN1), starts the site's SQL Server stand-in
# (sa password LOCKDOWN_PASSWORD, by default the Default value of the first-start dialog) and runs the program, under xvfb-run when
# there is no display.
set -euo pipefail
cd "$(dirname "$0")"
[ -f veldeRex/src/bin/Release/net48/veldeRex.exe ] || bash build.sh
mkdir -p run
cd run
[ -e COM3 ] || touch COM3
[ -p SCN1 ] || mkfifo SCN1
dotnet ../stubs/LockdownServer/bin/Release/net10.0/LockdownServer.dll --password "${LOCKDOWN_PASSWORD:-<SQL_PASSWORD>}" --data server-data > server.log 2>&1 &
server=$!
trap 'kill $server 2>/dev/null || true' EXIT
sleep 2
if [ -n "${DISPLAY:-}" ]; then
  mono ../veldeRex/src/bin/Release/net48/veldeRex.exe
else
  xvfb-run -a -s "-screen 0 480x640x24" mono ../veldeRex/src/bin/Release/net48/veldeRex.exe
fi
