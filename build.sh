#!/bin/bash
# Builds every part, the native stand-ins included, and runs every test: bash build.sh
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
gcc -O2 -shared -fPIC -o stubs/librfc32/librfc32.so stubs/librfc32/librfc32.c -lsqlite3 -lpthread
gcc -O2 -o stubs/librfc32/sapcaller stubs/librfc32/sapcaller.c
dotnet build QUALERA.slnx
xvfb-run -a dotnet test QUALERA.slnx --no-build
