#!/usr/bin/env bash
# Both build the preloaded pty library, the stand-in device and the example first.
# ./run.sh test: then builds and runs every test under Xvfb.
# ./run.sh example: runs the example against the stand-in device on a pseudo-terminal pair.
set -euo pipefail
cd "$(dirname "$0")"
mkdir -p build
gcc -shared -fPIC -Wall -O2 -o build/ptyserial.so stubs/ptyserial.c -ldl
export LD_PRELOAD="$PWD/build/ptyserial.so"
dotnet build stubs/GNetDevice/GNetDevice.vbproj -v q -nologo
dotnet build examples/GNetPlusExample/GNetPlusExample.vbproj -v q -nologo
case "${1:-test}" in
    test)
        xvfb-run -a -s -noreset dotnet test tests/CYTERENNF.Tests.vbproj
        ;;
    example)
        line=$(mktemp -d)
        socat pty,raw,echo=0,link="$line/A" pty,raw,echo=0,link="$line/B" &
        socat_pid=$!
        trap 'kill ${device_pid:-} $socat_pid 2>/dev/null; rm -rf "$line"' EXIT
        while [ ! -e "$line/A" ] || [ ! -e "$line/B" ]; do sleep 0.1; done
        mono stubs/GNetDevice/bin/Debug/net48/GNetDevice.exe "$line/B" &
        device_pid=$!
        sleep 1
        echo "Device end: $line/B (write an event frame there while the example waits)"
        xvfb-run -a -s -noreset mono examples/GNetPlusExample/bin/Debug/net48/GNetPlusExample.exe "$line/A"
        ;;
    *)
        echo "usage: ./run.sh [test|example]" >&2
        exit 2
        ;;
esac
