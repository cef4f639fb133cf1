#!/usr/bin/env bash
# ./run.sh test: builds the preloaded pty library, then builds and runs every test under Xvfb.
set -euo pipefail
cd "$(dirname "$0")"
mkdir -p build
gcc -shared -fPIC -Wall -O2 -o build/ptyserial.so stubs/ptyserial.c -ldl
export LD_PRELOAD="$PWD/build/ptyserial.so"
case "${1:-test}" in
    test)
        xvfb-run -a dotnet test tests/CYTERENNF.Tests.vbproj
        ;;
    *)
        echo "usage: ./run.sh [test]" >&2
        exit 2
        ;;
esac
