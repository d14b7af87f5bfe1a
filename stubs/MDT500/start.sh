#!/usr/bin/env bash
# Stand-in (stubs/): starts the MDT500 stand-in (this folder) behind the serial cable stand-in
# (stubs/serial/cable.sh), prints the serial port name to open, and runs until interrupted.
# Usage: start.sh [HOST_LINK]
#   HOST_LINK: the port to open, default /dev/ttyUSB-MDT500 (SerialPort.GetPortNames lists it);
#   where its folder is not writable, the same name in $TMPDIR.
#   MDT500_CONTROL=PATH: a FIFO made there takes fault lines for the stand-in (see Program.cs).
# The program that opens the port runs with LD_PRELOAD=<repo>/stubs/serial/libptyshim.so.
set -euo pipefail
here="$(cd "$(dirname "$0")" && pwd)"
host="${1:-/dev/ttyUSB-MDT500}"
[ -w "$(dirname "$host")" ] || host="${TMPDIR:-/tmp}/$(basename "$host")"
exe="$here/bin/Release/net48/MDT500.exe"
if [ ! -f "$exe" ] || [ -n "$(find "$here" -maxdepth 1 -name '*.cs' -newer "$exe")" ]; then
  dotnet build "$here/MDT500.csproj" -c Release -nologo -v q >&2
fi
work="$(mktemp -d)"
pids=()
cleanup() { kill "${pids[@]}" 2>/dev/null || true; wait 2>/dev/null || true; rm -rf "$work"; }
trap cleanup EXIT
trap 'exit 130' INT TERM
"$here/../serial/cable.sh" "$host" "$work/device" &
pids+=($!)
for _ in $(seq 100); do [ -e "$host" ] && [ -e "$work/device" ] && break; sleep 0.05; done
args=("$work/device")
if [ -n "${MDT500_CONTROL:-}" ]; then
  [ -p "$MDT500_CONTROL" ] || mkfifo "$MDT500_CONTROL"
  args+=("$MDT500_CONTROL")
fi
mono "$exe" "${args[@]}" >"$work/log" &
pids+=($!)
for _ in $(seq 200); do grep -q ready "$work/log" 2>/dev/null && break; sleep 0.05; done
echo "$host"
wait -n "${pids[@]}"
