#!/bin/sh
# Rebuilds the test images from raw.bin (34304 bytes: "EVF raw test line NNNNN ..." text) with Debian's ewf-tools.
set -e; cd "$(dirname "$0")"
A="-u -b 16 -C CASE-42 -D Test-description -e Examiner-J -E EV-7 -N Some-notes"
ewfacquire $A -c none -t plain raw.bin; ewfacquire $A -c best -t packed raw.bin
ewfacquire $A -c none -f encase2 -t old raw.bin
# Split (EnCase, and SMART named in lower case): 70 copies of raw.bin's first 16 KiB over 1 MiB segments, gzipped (the test unpacks them)
for i in $(seq 70); do head -c 16384 raw.bin; done > big.raw
ewfacquire $A -c none -S 1048576 -t split big.raw; ewfacquire $A -c none -f smart -S 1048576 -t smart big.raw
rm big.raw; gzip -9n split.E01 split.E02 smart.s01 smart.s02
