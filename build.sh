#!/usr/bin/env bash
# Builds the native stand-ins (stubs/) and every project of Imaging.slnx, then runs every test.
# Tests that open windows need a display: run it as  xvfb-run -a ./build.sh
# The test projects run one after another (-m:1): they share the display and the stand-in printer queue.
set -uo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
make -C stubs || exit 1
dotnet build Imaging.slnx || exit 1
log=$(mktemp)
dotnet test Imaging.slnx --no-build -m:1 2>&1 | tee "$log"
rc=${PIPESTATUS[0]}
passed=$(grep -oE 'Passed: +[0-9]+' "$log" | awk '{s+=$2} END {print s+0}')
failed=$(grep -oE 'Failed: +[0-9]+' "$log" | awk '{s+=$2} END {print s+0}')
rm -f "$log"
echo "$passed passed, $failed failed"
exit $rc
