#!/bin/bash
# Builds every part and runs every test: bash build.sh
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
xvfb-run -a dotnet test QUALERA.slnx
