#!/usr/bin/env bash
# Builds ElviRen with its stand-ins and runs the tests (tests/) under Xvfb. Run as root: the
# reflectometer's stand-in links its line as /dev/ttyUSB0.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build tests/ElviRen.Tests.vbproj -nologo -v q
export MONO_IOMAP=all LD_PRELOAD="$PWD/src/bin/Debug/net48/libserialpty.so"
unset http_proxy
xvfb-run -a dotnet test tests/ElviRen.Tests.vbproj --no-build -nologo "$@"
