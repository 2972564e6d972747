#!/usr/bin/env bash
# Builds everything, starts the web API stand-in (stubs/MyNumApi) and trusts its certificate, runs
# all tests on a virtual display, and stops the stand-in again.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build ReadHokenData.slnx
pem=stubs/MyNumApi/bin/Debug/net10.0/MyNumApi.pem
rm -f "$pem"
dotnet stubs/MyNumApi/bin/Debug/net10.0/MyNumApi.dll &
stub=$!
trap 'kill $stub' EXIT
while [ ! -s "$pem" ]; do sleep 0.2; done
cert-sync --user "$pem" > /dev/null
# -noreset: Mono's WinForms connects, disconnects and connects again; a server reset in between
# refuses the second connection.
MONO_IOMAP=all xvfb-run -a -s "-screen 0 1280x1024x24 -noreset" dotnet test ReadHokenData.slnx --no-build
