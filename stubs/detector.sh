#!/usr/bin/env bash
# Plays a detector on PORT (e.g. /dev/ttyUSB0) with the stand-in in stubs/Detector, behind a
# pseudo-terminal made by socat. Each time the program opens PORT a fresh stand-in starts, as an
# Arduino restarts when its port opens. Runs until stopped; needs root.
# Usage: stubs/detector.sh PORT [--name NAME] [--sd DIR | --sd-failed]
set -e
here=$(cd "$(dirname "$0")" && pwd)
port=$1
shift
# The lock keeps two of these started at once from building at the same time.
flock "$here/Detector" dotnet build "$here/Detector" -o "$here/Detector/bin/stand-in" -v q -nologo >/dev/null
while true; do
    socat pty,link="$port",raw,echo=0,wait-slave EXEC:"$here/Detector/bin/stand-in/Detector $*"
done
