#!/usr/bin/env bash
# Runs its arguments with the stand-ins of stubs/: builds libkernel32.so (kernel32.c) and
# libptyline.so (ptyline.c) into stubs/build, loads them, and gives Windows Forms an X display.
set -e
stubs=$(cd "$(dirname "$0")" && pwd)
mkdir -p "$stubs/build"
gcc -shared -fPIC -O2 -o "$stubs/build/libkernel32.so" "$stubs/kernel32.c"
gcc -shared -fPIC -O2 -o "$stubs/build/libptyline.so" "$stubs/ptyline.c" -ldl
export LD_LIBRARY_PATH="$stubs/build${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}"
export LD_PRELOAD="$stubs/build/libptyline.so${LD_PRELOAD:+:$LD_PRELOAD}"
exec xvfb-run -a "$@"
