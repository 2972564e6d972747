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
MONO_IOMAP=all xvfb-run -a dotnet test ReadHokenData.slnx --no-build
