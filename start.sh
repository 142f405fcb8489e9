#!/bin/bash
# Starts RDT.exe with one command line on a copy of the sample device stubs/device, made anew in
# ${WORK_DIR:-/tmp/rdt-device}, and prints the RetVal and ErrMsg that RDT.exe left in its RDT key.
# With --example it runs the library's example on that copy instead.
set -e
cd "$(dirname "$0")"
log=$(./build.sh --no-test 2>&1) || { echo "$log"; exit 1; }
work=${WORK_DIR:-/tmp/rdt-device}
rm -rf "$work"
cp -r stubs/device "$work"
mkdir -p /tmp/rdt-share
export DEVICE_DIR="$work" LD_LIBRARY_PATH="$PWD/stubs/lib${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}" MONO_IOMAP=all
if [ "$1" = --example ]; then exec mono 002_RemoteDeviceTools/example/bin/Debug/net48/Example.exe; fi
mono 001_part/src/bin/Debug/net48/RDT.exe "$@"
key="$work/Registry/HKCU/Software/IxveVik/GEHAMOBILE/RDT"
if [ -f "$key/RetVal" ]; then echo "RetVal: $(cat "$key/RetVal")"; echo "ErrMsg: $(cat "$key/ErrMsg")"; fi
