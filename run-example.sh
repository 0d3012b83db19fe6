#!/usr/bin/env bash
# Starts the licensing server stand-in on 127.0.0.1 and runs the licensing example against it.
# Usage: bash run-example.sh [user password]
set -eu
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build stubs/LicensingServer -nologo -v q >/dev/null
dotnet build examples/LicensingExample -nologo -v q >/dev/null
mono stubs/LicensingServer/bin/Debug/net48/LicensingServer.exe 127.0.0.1 2020 5080 &
server=$!
trap 'kill $server 2>/dev/null' EXIT
sleep 2
cd examples/LicensingExample/bin/Debug/net48
mono Zalnevel.exe "${1:-alice}" "${2:-secret}"
