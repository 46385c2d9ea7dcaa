#!/usr/bin/env bash
# Builds ElvaRia.sln and runs all tests (README's one command), one test project at a time: the
# projects' registry tests share Mono's emulated registry.
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build ElvaRia.sln
# -noreset: by default Xvfb resets when its last client leaves, and drops connections opened meanwhile
# (a test host opening its display as a program it started exits failed with "Could not open display").
xvfb-run -a -s "-screen 0 1280x1024x24 -noreset" dotnet test ElvaRia.sln --no-build -m:1
