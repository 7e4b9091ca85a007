#!/bin/sh
# Device stand-in (not the real hardware): makes the pty pairs of the controller's serial lines in a
# run folder and starts the stand-in program at their far ends.
#   stubs/devices/start.sh <run folder> [settings file]
# For each line (COM1 module bus, COM2 TMFC line, and every COMn that the settings name for a serial
# instrument) socat links <run>/COMn (opened by the controller, whose working folder is <run>) to
# <run>/devices.ports/COMn (opened by the stand-in). Without a settings file, the example
# devices.txt is copied to <run>/devices.txt, which can then be edited while it runs.
# The state file <run>/devices.state shows what the controller wrote; <run>/devices.log is the output.
# Stop: kill $(cat <run>/devices.pids)
set -e
HERE=$(cd "$(dirname "$0")" && pwd)
[ -n "$1" ] || { echo "usage: $0 <run folder> [settings file]" >&2; exit 2; }
mkdir -p "$1"
RUN=$(cd "$1" && pwd)
if [ -n "$2" ]; then SETTINGS=$(cd "$(dirname "$2")" && pwd)/$(basename "$2")
else SETTINGS=$RUN/devices.txt; [ -f "$SETTINGS" ] || cp "$HERE/devices.txt" "$SETTINGS"; fi
EXE=$HERE/bin/Debug/Devices.exe
[ -f "$EXE" ] || (cd "$HERE" && dotnet build Devices.vbproj -nologo -v q >&2)

PORTS=$(awk '$1=="busport"||$1=="tmfcport"||$1=="ascii"||$1=="modbus"{print $2}' "$SETTINGS")
PORTS=$(printf '%s\n' 1 2 $PORTS | sort -un)
mkdir -p "$RUN/devices.ports"
: > "$RUN/devices.pids"
for N in $PORTS; do
    rm -f "$RUN/COM$N" "$RUN/devices.ports/COM$N"
    socat pty,link="$RUN/COM$N",raw,echo=0 pty,link="$RUN/devices.ports/COM$N",raw,echo=0 </dev/null >/dev/null 2>&1 &
    echo $! >> "$RUN/devices.pids"
done
for N in $PORTS; do
    i=0; while [ ! -e "$RUN/COM$N" ] || [ ! -e "$RUN/devices.ports/COM$N" ]; do
        i=$((i+1)); [ $i -lt 100 ] || { echo "socat did not make COM$N" >&2; exit 1; }; sleep 0.05; done
done
rm -f "$RUN/devices.state"
mono "$EXE" "$SETTINGS" "$RUN/devices.state" "$RUN/devices.ports" </dev/null > "$RUN/devices.log" 2>&1 &
echo $! >> "$RUN/devices.pids"
i=0; while [ ! -f "$RUN/devices.state" ]; do
    i=$((i+1)); [ $i -lt 200 ] || { echo "the stand-in did not start, see $RUN/devices.log" >&2; exit 1; }; sleep 0.05; done
echo "devices: COM$(echo $PORTS | sed 's/ /, COM/g') ready in $RUN (settings $SETTINGS, state $RUN/devices.state)"
echo "stop with: kill \$(cat $RUN/devices.pids)"
