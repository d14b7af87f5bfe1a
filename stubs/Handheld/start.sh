#!/usr/bin/env bash
# Starts the WinCE handheld stand-in (stubs/): a serial cable (../serial/cable.sh) whose host end is
# linked as "/dev/ttyUSB-Field Communicator", and Handheld.exe on the other end serving FOLDER as the
# handheld's file system. Prints "ready: ..." once it answers; stop it by ending this script.
# Usage: start.sh FOLDER      (builds Handheld.exe with Mono's mcs when it is missing or older)
# The program that opens the host end with SerialPort runs with LD_PRELOAD=stubs/serial/libptyshim.so.
set -euo pipefail
here="$(cd "$(dirname "$0")" && pwd)"
folder="${1:?usage: start.sh FOLDER}"
host_link="/dev/ttyUSB-Field Communicator"
exe="$here/bin/Handheld.exe"
if [ ! -f "$exe" ] || [ "$here/Handheld.cs" -nt "$exe" ]; then
  mkdir -p "$here/bin"
  mcs -nologo -out:"$exe.tmp" "$here/Handheld.cs" && mv "$exe.tmp" "$exe"
fi
work="$(mktemp -d)"
device_link="$work/handheld"
pids=()
cleanup() { for p in "${pids[@]}"; do kill "$p" 2>/dev/null || true; done; rm -rf "$work"; }
trap cleanup EXIT
trap 'exit 0' TERM INT
bash "$here/../serial/cable.sh" "$host_link" "$device_link" &
pids+=($!)
for _ in $(seq 100); do [ -e "$device_link" ] && [ -e "$host_link" ] && break; sleep 0.05; done
mono "$exe" "$device_link" "$folder" &
pids+=($!)
wait "${pids[1]}"
