#!/usr/bin/env bash
# Part of the logger stand-in (see README): builds the program and the stand-in, lays the virtual
# serial cable (a socat pseudo-terminal pair), starts the stand-in on one end with a record file
# (stubs/records.txt unless one is named), then the program; both close when the program closes.
set -eu
records=$(realpath "${1:-$(dirname "$0")/records.txt}")
cd "$(dirname "$0")/.."
dotnet build src -nologo -v q
dotnet build stubs -nologo -v q
gcc -shared -fPIC -o stubs/bin/ptyfix.so stubs/ptyfix.c -ldl
export LD_PRELOAD=$PWD/stubs/bin/ptyfix.so MONO_IOMAP=all
cable=$(mktemp -d)
socat pty,raw,echo=0,link="$cable/logger" pty,raw,echo=0,link="$cable/program" &
pids=$!
trap 'kill $pids 2>/dev/null; rm -rf "$cable"' EXIT
until [ -e "$cable/logger" ] && [ -e "$cable/program" ]; do sleep 0.1; done
mono stubs/bin/Debug/net48/Logger.exe "$cable/logger" "$records" &
pids="$pids $!"
# Mono's folder dialog opens at the Desktop folder; reading into one that doesn't exist throws.
mkdir -p "$HOME/Desktop"
echo "Type $cable/program into the Com Port box, then click Connect."
mono src/bin/Debug/net48/SerialPortInterface.exe
