#!/bin/sh
# Builds the program and its tests, then runs the tests under Mono in Xvfb from the checkout's top.
set -e
cd "$(dirname "$0")/.."
dotnet build -nologo -v q tests/Tests.vbproj
MONO_IOMAP=all xvfb-run -a mono tests/bin/Debug/net48/Tests.exe
