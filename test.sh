#!/usr/bin/env bash
# Builds everything and runs every test: the device library's (C#) and the program's (VB), each in
# a fresh working folder under test-run/, with the site's SQL Server stand-in running, under
# xvfb-run (the program's Globals start a Windows Forms timer).
set -euo pipefail
cd "$(dirname "$0")"
bash build.sh
runner=~/.nuget/packages/xunit.runner.console/2.9.3/tools/net452/xunit.console.exe
# xunit runs in the folder of the tests' assembly, so each runs from a fresh copy of its build;
# in the runner's own AppDomain, as unloading one hangs Mono now and then
rm -rf test-run && mkdir test-run
cp -r IxroVex/tests/bin/Release/net48 test-run/ixrovex
cp -r veldeRex/tests/bin/Release/net48 test-run/velderex
export LOCKDOWN_PASSWORD=test-password
dotnet stubs/LockdownServer/bin/Release/net10.0/LockdownServer.dll --password "$LOCKDOWN_PASSWORD" --data test-run/server-data > test-run/server.log 2>&1 &
server=$!
trap 'kill $server 2>/dev/null || true' EXIT
sleep 2
xvfb-run -a mono "$runner" test-run/ixrovex/IxroVex.Tests.dll -appdomains denied | tee test-run/results.txt
xvfb-run -a mono "$runner" test-run/velderex/veldeRex.Tests.dll -appdomains denied | tee -a test-run/results.txt
awk '/Total:/ { gsub(",", ""); for (i = 1; i < NF; i++) { if ($i == "Total:") t += $(i + 1); if ($i == "Failed:" || $i == "Errors:") f += $(i + 1) } }
     END { print "tests: " t - f " passed, " f " failed" }' test-run/results.txt
