#!/bin/bash
# Builds the device stand-in (stubs/device.c), RemoteDeviceTools, RDT.exe, the library's example
# and the tests, then runs the tests under Mono. With --no-test it only builds.
set -e
cd "$(dirname "$0")"
mkdir -p stubs/lib
gcc -shared -fPIC -O2 -Wall -Wno-format-truncation -o stubs/lib/libcoredll.so stubs/device.c
for name in Coredll iphlpapi wzcsapi aygshell; do ln -sf libcoredll.so "stubs/lib/lib$name.so"; done
dotnet build -nologo -v q -clp:ErrorsOnly tests/Tests.vbproj
dotnet build -nologo -v q -clp:ErrorsOnly 002_RemoteDeviceTools/example/Example.vbproj
[ "$1" = --no-test ] && exit 0
export LD_LIBRARY_PATH="$PWD/stubs/lib${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}" MONO_IOMAP=all
xvfb-run -a dotnet test --no-build tests/Tests.vbproj
