#!/usr/bin/env bash
# Builds the tests and the logger stand-in, then runs the tests under Mono on a virtual screen.
set -eu
cd "$(dirname "$0")/.."
dotnet build tests -nologo -v q
dotnet build stubs -nologo -v q
gcc -shared -fPIC -o stubs/bin/ptyfix.so stubs/ptyfix.c -ldl
runner=${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
log=$(mktemp)
set +e
# A read or poll that hangs would never end, so the run has a time limit.
LD_PRELOAD=$PWD/stubs/bin/ptyfix.so MONO_IOMAP=all xvfb-run -a timeout 300 \
  mono "$runner" tests/bin/Debug/net48/SerialPortInterface.Tests.dll -parallel none -noshadow | tee "$log"
status=${PIPESTATUS[0]}
grep -o 'Total: [0-9]*, Errors: [0-9]*, Failed: [0-9]*, Skipped: [0-9]*' "$log" |
  awk -F'[^0-9]+' '{ print $2 - $3 - $4 - $5 " passed, " $3 + $4 " failed, " $5 " skipped" }'
rm -f "$log"
exit "$status"
