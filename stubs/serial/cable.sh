#!/usr/bin/env bash
# Stand-in serial cable (stubs/): a socat pty pair whose two ends are linked at HOST_LINK and
# DEVICE_LINK, and the LD_PRELOAD shim (ptyshim.c) that Mono's SerialPort needs to open a pty.
# Usage: cable.sh HOST_LINK DEVICE_LINK   (runs socat in the foreground; kill it to unplug)
# The program that opens HOST_LINK with SerialPort runs with LD_PRELOAD=<this folder>/libptyshim.so.
set -euo pipefail
here="$(cd "$(dirname "$0")" && pwd)"
if [ ! -f "$here/libptyshim.so" ] || [ "$here/ptyshim.c" -nt "$here/libptyshim.so" ]; then
  gcc -shared -fPIC -O2 -o "$here/libptyshim.so" "$here/ptyshim.c" -ldl
fi
exec socat "pty,raw,echo=0,link=$1" "pty,raw,echo=0,link=$2"
