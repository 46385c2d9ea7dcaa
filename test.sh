#!/usr/bin/env bash
# Builds ElvaRia.sln and runs all tests (README's one command).
set -euo pipefail
cd "$(dirname "$0")"
MONO_IOMAP=all xvfb-run -a dotnet test ElvaRia.sln
