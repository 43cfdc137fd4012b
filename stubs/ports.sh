#!/usr/bin/env bash
# Runs COMMAND so that SerialPort.GetPortNames lists every /dev/ttyUSB* that exists, such as the
# pseudo-terminals of stubs/detector.sh: on Linux it reads /sys/class/tty, so a tmpfs there, in a
# mount namespace of its own, holds NAME/device/tty for each port. Needs root.
# Usage: stubs/ports.sh COMMAND...
exec unshare -m bash -c '
mount -t tmpfs ports /sys/class/tty
for port in /dev/ttyUSB*; do
    [ -e "$port" ] && mkdir -p "/sys/class/tty/${port#/dev/}/device/tty"
done
exec env --default-signal=INT "$@"' ports.sh "$@"
