#!/bin/bash
# Starts tora3aux.exe with the sample config stubs/tora3.ini, serving the sample update folder
# stubs/server on loopback; arguments go on to tora3aux.exe. Without a display it uses xvfb-run.
cd "$(dirname "$0")/.."
python3 -m http.server 8471 --bind 127.0.0.1 --directory stubs/server >/dev/null 2>&1 &
trap 'kill $!' EXIT
sleep 1
export MONO_IOMAP=all
$([ -z "$DISPLAY" ] && echo xvfb-run -a) mono src/bin/Debug/net48/tora3aux.exe "MyConf:stubs/tora3.ini" "$@"
