#!/usr/bin/env bash
# Builds the program and the 1-Wire stand-in, starts the stand-in and opens Form1, set to
# discover the stand-in's HA7Net on this machine. Closing the window stops the stand-in.
set -u
cd "$(dirname "$0")"
dotnet build App/src/App.vbproj -nologo -v q -clp:ErrorsOnly || exit 1
dotnet build stubs/StandIn.vbproj -nologo -v q -clp:ErrorsOnly || exit 1
. stubs/standin.sh
echo "HA7E: choose HA7E, then type $HA7E_PORT in Port / Address."
LD_PRELOAD="$SERIAL_SHIM" mono App/src/bin/Debug/net48/App.exe
