#!/bin/bash
# Starts the stand-in for the device (stubs/device, not part of PLoader) in the background,
# joined by socat to a pseudo-terminal, and prints the port, the image file and socat's pid.
# Usage: stubs/start.sh [port] [image file] [bootloader version] [BIOS version]
# PLoader is then started with LD_PRELOAD pointing at stubs/ptyline.so (see README.md).
set -e
cd "$(dirname "$0")"
bash build.sh > /dev/null
port=${1:-/dev/ttyUSB0}
obraz=${2:-/tmp/ploader_device.bin}
rm -f "$port" "$obraz"
socat pty,raw,echo=0,link="$port" EXEC:"mono $PWD/device/bin/Debug/net48/Device.exe $obraz ${3:-3} ${4:-7}" > /dev/null 2>&1 &
while [ ! -e "$port" ]; do sleep 0.1; done
echo "port: $port"
echo "image: $obraz"
echo "pid: $!"
