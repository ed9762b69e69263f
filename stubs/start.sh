#!/usr/bin/env bash
# Starts midaRo under Mono with the stand-ins of stubs/ (build it first, see the README): the sensor
# stand-in on COM3 in the program's folder, by default a 50 Hz sine of 1 g on each axis (SENSOR sets
# its arguments, e.g. SENSOR="50 1 80 0.5 120 0.25"), and the serial driver's answers and kernel32
# through LD_PRELOAD. The arguments go to the program, e.g. a .plfvib file.
set -e
root=$(cd "$(dirname "$0")/.." && pwd)
bin=$root/src/bin/Debug/net48
args=()
for arg in "$@"; do args+=("$(realpath -m "$arg")"); done
cd "$bin"
mono "$root/stubs/Sensor/bin/Debug/net48/Sensor.exe" COM3 ${SENSOR:-50 1} &
sensor=$!
trap 'kill $sensor; rm -f COM3' EXIT
MONO_IOMAP=all LD_PRELOAD="$bin/libserialpty.so $bin/libkernel32.so" mono midaRo.exe "${args[@]}"
