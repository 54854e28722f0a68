#!/usr/bin/env bash
# The test command: installs and starts what is needed (scripts/env.sh), then builds and runs the
# xunit tests under Mono, Windows Forms on a virtual X display.
source "$(dirname "$0")/env.sh"
cd "$ROOT"
xvfb-run -a -s "-screen 0 1280x1024x24" dotnet test tests/ObsaTix.Tests.vbproj --logger "console;verbosity=normal" "$@"
