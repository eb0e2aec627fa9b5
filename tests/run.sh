#!/usr/bin/env bash
# Builds everything and starts the example (example/start.sh: the SQL Server stand-in on seed.sql, the page host),
# runs the tests against them, then stops them.
set -euo pipefail
cd "$(dirname "$0")/.."
log=$(mktemp)
bash example/start.sh > "$log" 2>&1 &
example=$!
trap 'kill -TERM $example 2>/dev/null; wait $example 2>/dev/null; rm -f "$log"' EXIT
until grep -q "iControls example:" "$log"; do
  kill -0 $example 2>/dev/null || { cat "$log"; exit 1; }
  sleep 0.5
done
dotnet test iControls.slnx --no-build
