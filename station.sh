#!/usr/bin/env bash
# Starts QualityValidation against the stand-ins: the M5e reader (stubs/M5eReader) with a tag field
# file, a pseudo-terminal joined to it by socat as the COM port COM1 (the ComPort setting, in the
# working folder), and the FTDI driver stand-in, whose devices.conf gives the reader the USB serial
# number FT5E0001. Under xvfb-run when there is no display.
# Usage: bash station.sh [tag field file, default: a copy of stubs/M5eReader/field.txt]
here=$(cd "$(dirname "$0")" && pwd)
work=${STATION_DIR:-/tmp/qualityvalidation}
mkdir -p "$work" && cd "$work" || exit 1
field=${1:-$work/field.txt}
[ -e "$field" ] || cp "$here/stubs/M5eReader/field.txt" "$field"
echo "Tag field: $field"

mono "$here/stubs/M5eReader/bin/Debug/net48/M5eReader.exe" "$field" 8081 &
reader=$!
( while true; do socat pty,link=COM1,raw,echo=0 tcp:127.0.0.1:8081 2>/dev/null; sleep 1; done ) &
joiner=$!
trap 'kill $joiner $reader 2>/dev/null; pkill -f "socat pty,link=COM1" 2>/dev/null' EXIT

export LD_PRELOAD=$here/stubs/ftd2xx/libFTD2XX.so FTD2XX_CONFIG=$here/stubs/ftd2xx/devices.conf MONO_IOMAP=all
program=$here/QualityValidation/bin/Debug/net48/QualityValidation.exe
if [ -n "${DISPLAY:-}" ]; then mono "$program"; else xvfb-run -a mono "$program"; fi
