#!/usr/bin/env bash
# Builds everything: the device stand-in (gcc), the device library, the program, the server
# stand-in and the test projects. Every program folder gets the device libraries beside it.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build stubs/LockdownServer/LockdownServer.csproj -c Release -v q -nologo
for p in 001_veldeRex/src/veldeRex.vbproj 001_veldeRex/tests/veldeRex.Tests.vbproj 002_IxroVex/tests/IxroVex.Tests.csproj; do
  dotnet build "$p" -c Release -v q -nologo
done
for out in 001_veldeRex/src/bin/Release/net48 001_veldeRex/tests/bin/Release/net48 002_IxroVex/tests/bin/Release/net48; do
  for lib in coredll DorrafenPinvokeSdk; do
    gcc -shared -fPIC -O2 -Wall -o "$out/lib$lib.so" "stubs/device/$lib.c"
  done
done
