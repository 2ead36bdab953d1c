#!/usr/bin/env bash
# Starts the program together with the engine starter stand-in (stubs/EngineStarter) on a
# pseudo-terminal pair made by socat: the program sees the pair's one end as /dev/ttyUSB<n>.
# Options are handed to the stand-in (--serial N --firmware N --voltage V --temperature C
# --image FILE). Without an X display the program runs under Xvfb.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build src/WindowsApplication1.vbproj -nologo -v quiet
dotnet build stubs/EngineStarter/EngineStarter.vbproj -nologo -v quiet
source stubs/pty-mono-config.sh
n=0
while [ -e /dev/ttyUSB$n ]; do n=$((n + 1)); done
port=/dev/ttyUSB$n
device_end=$(mktemp -u /tmp/engine-starter-XXXXXX)
socat pty,raw,echo=0,link=$port pty,raw,echo=0,link="$device_end" &
socat_pid=$!
trap 'kill $stand_in_pid $socat_pid 2>/dev/null; rm -f "$PTY_MONO_CONFIG"' EXIT
stand_in_pid=
while [ ! -e "$device_end" ] || [ ! -e $port ]; do sleep 0.1; done
mono --config "$PTY_MONO_CONFIG" stubs/EngineStarter/bin/Debug/net48/EngineStarter.exe "$device_end" "$@" &
stand_in_pid=$!
echo "Pick $port in the program's port list and click Open."
display=()
[ -n "${DISPLAY:-}" ] || display=(xvfb-run -a -s "-screen 0 1280x1024x24")
MONO_IOMAP=all "${display[@]}" mono --config "$PTY_MONO_CONFIG" src/bin/Debug/net48/WindowsApplication1.exe
