#!/usr/bin/env bash
# Builds ElvaRia.sln and runs all tests (README's one command), one test project at a time: the
# projects' registry tests share Mono's emulated registry.
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build ElvaRia.sln
xvfb-run -a dotnet test ElvaRia.sln --no-build -m:1
