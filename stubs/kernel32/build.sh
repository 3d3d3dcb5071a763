#!/bin/sh
# Builds libkernel32ini.so (stand-in for kernel32.dll's INI functions) into the folder given (default: .).
set -e
out="${1:-.}"
mkdir -p "$out"
gcc -O2 -shared -fPIC -Wall -o "$out/libkernel32ini.so" "$(dirname "$0")/kernel32ini.c"
