#!/usr/bin/env bash
# Builds everything: the device stand-in (gcc), the device library, the program, the server
# stand-in and the test projects. Every program folder gets the device libraries beside it.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build stubs/LockdownServer/LockdownServer.csproj -c Release -v q -nologo
for p in veldeRex/src/veldeRex.vbproj veldeRex/tests/veldeRex.Tests.vbproj IxroVex/tests/IxroVex.Tests.csproj; do
  dotnet build "$p" -c Release -v q -nologo
done
for out in veldeRex/src/bin/Release/net48 veldeRex/tests/bin/Release/net48 IxroVex/tests/bin/Release/net48; do
  for lib in coredll DorrafenPinvokeSdk; do
    gcc -shared -fPIC -O2 -Wall -o "$out/lib$lib.so" "stubs/device/$lib.c"
  done
done
