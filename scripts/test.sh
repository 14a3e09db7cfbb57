#!/usr/bin/env bash
# Builds, sets up the stand-ins, and runs the tests (xunit, net48 under Mono) on a new Xvfb screen.
export SITE_ROOT=$(cd "$(dirname "${BASH_SOURCE[0]}")/.." && pwd)/build/test-www
source "$(dirname "${BASH_SOURCE[0]}")/setup.sh"
start_xvfb
export NEXT_LAUNCHER=$BUILD/launcher-next/Launcher.exe
set +e
dotnet test "$ROOT/tests/Launcher.Tests" --logger "console;verbosity=normal"
status=$?
kill $SITE_PID $XVFB_PID
exit $status
