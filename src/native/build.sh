#!/bin/sh
# Builds the native libraries into folder $1 as ELF shared objects named as the VB Declares say.
set -e
out=${1:?usage: build.sh OUTDIR}
src=$(dirname "$0")
mkdir -p "$out"
gcc -shared -fPIC -O2 -Wall -o "$out/CoreCalc.dll" "$src/CoreCalc.c" -lm
gcc -shared -fPIC -O2 -Wall -o "$out/WindRose2.dll" "$src/WindRose2.c"
