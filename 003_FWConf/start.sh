#!/usr/bin/env bash
# Builds and starts FWConf under Mono with its stand-ins seeded (stubs/seed.sh; pass --no-service
# to start without the SQL service). Without a display it runs under xvfb-run.
set -euo pipefail
cd "$(dirname "$0")/.."
dotnet build 003_FWConf/src/App.vbproj -nologo -v q
. stubs/seed.sh "$@"
export MONO_IOMAP=all
exe=003_FWConf/src/bin/Debug/net48/FWConf.exe
if [ -n "${DISPLAY:-}" ]; then exec mono "$exe"; fi
exec xvfb-run -a mono "$exe"
