#!/usr/bin/env bash
# Builds and starts the stand-in line-status server with the example lines file, then the monitor
# (under xvfb-run where there is no display). The stand-in stops when the monitor closes.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build stubs -v q
dotnet build src -v q
mono stubs/bin/Debug/net48/LineStatusServer.exe stubs/lines.txt &
stub=$!
trap 'kill $stub' EXIT
if [ -n "${DISPLAY:-}" ]; then
  mono src/bin/Debug/net48/vgStatusMonitor.exe
else
  xvfb-run -a mono src/bin/Debug/net48/vgStatusMonitor.exe
fi
