#!/usr/bin/env bash
# Builds everything, starts the SQL Server stand-in on the example's seed data, runs the tests, stops it.
set -euo pipefail
cd "$(dirname "$0")/.."
dotnet build iControls.slnx
dotnet stubs/SqlServerStandIn/bin/Debug/net10.0/SqlServerStandIn.dll 14333 example/seed.sql &
standin=$!
trap 'kill $standin 2>/dev/null || true' EXIT
for _ in $(seq 50); do (exec 3<>/dev/tcp/127.0.0.1/14333) 2>/dev/null && break; sleep 0.2; done
dotnet test iControls.slnx --no-build
