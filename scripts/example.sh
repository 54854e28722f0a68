#!/usr/bin/env bash
# The example command: the same services and stand-ins as the tests (scripts/env.sh), then the
# example program of example/ built and run under Mono.
source "$(dirname "$0")/env.sh"
cd "$ROOT"
dotnet build example/ObsaTix.Example.vbproj -nologo -v q -o "$RUN/example"
mono "$RUN/example/ObsaTix.Example.exe"
