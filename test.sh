#!/bin/bash
# Builds and starts everything (start.sh), runs the tests against the running service, stops what it started.
ROOT=$(cd "$(dirname "$0")" && pwd)
export MONO_IOMAP=all
bash "$ROOT/start.sh" || { bash "$ROOT/start.sh" stop; exit 1; }
dotnet test "$ROOT/tests/Tests.vbproj" -nologo "$@"
rc=$?
bash "$ROOT/start.sh" stop
exit $rc
