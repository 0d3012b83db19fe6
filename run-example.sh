#!/usr/bin/env bash
# Starts each example: the licensing example against the licensing server stand-in on 127.0.0.1,
# then the upgrade-check dialog example (on a virtual display when there is none).
# Usage: bash run-example.sh [user password]
set -eu
cd "$(dirname "$0")"
export MONO_IOMAP=all
for project in stubs/LicensingServer examples/LicensingExample examples/UpgradeCheckExample; do
    dotnet build "$project" -nologo -v q >/dev/null
done

mono stubs/LicensingServer/bin/Debug/net48/LicensingServer.exe 127.0.0.1 2020 5080 &
server=$!
trap 'kill $server 2>/dev/null' EXIT
sleep 2
(cd examples/LicensingExample/bin/Debug/net48 && mono Zalnevel.exe "${1:-alice}" "${2:-secret}")

cd examples/UpgradeCheckExample/bin/Debug/net48
if [ -n "${DISPLAY:-}" ]; then mono UpgradeCheckExample.exe; else xvfb-run -a mono UpgradeCheckExample.exe; fi || true
