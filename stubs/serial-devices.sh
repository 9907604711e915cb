#!/bin/bash
# Starts the serial device stand-ins (stubs/SerialDevices: the MEI bill acceptor and the ccTalk coin
# acceptor, not the real devices): two socat pty pairs, near ends /dev/ttyUSB0 (bill) and
# /dev/ttyUSB1 (ccTalk) for the service's port probing, far ends in RUN_DIR, then SerialDevices.exe
# in the foreground. Items come from $KIOSK_DEVICES/bill and $KIOSK_DEVICES/cctalk (shared/DEVICES.md).
# While the host talks to a device, its /dev/ttyUSB link is renamed to /dev/held-ttyUSB*, unlisted.
# Use: stubs/serial-devices.sh [RUN_DIR]   (stop it with kill: socat and the links go too)
# Build first: dotnet build stubs/SerialDevices/SerialDevices.vbproj
set -e
here=$(cd "$(dirname "$0")" && pwd)
run=${1:-$(mktemp -d /tmp/serial-devices.XXXXXX)}
mkdir -p "$run"
exe=$(ls "$here"/SerialDevices/bin/*/net48/SerialDevices.exe 2>/dev/null | head -n 1)
[ -n "$exe" ] || { echo "serial-devices.sh: build stubs/SerialDevices first" >&2; exit 1; }
export MONO_CONFIG=$("$here/mono-config.sh" "$run")

pids=()
cleanup() {
    set +e; trap - EXIT TERM INT
    [ ${#pids[@]} -gt 0 ] && kill "${pids[@]}" 2>/dev/null
    wait 2>/dev/null
    rm -f /dev/ttyUSB0 /dev/ttyUSB1 /dev/held-ttyUSB0 /dev/held-ttyUSB1 "$run/bill-port" "$run/cctalk-port"
}
trap cleanup EXIT
trap 'exit 143' TERM
trap 'exit 130' INT

rm -f /dev/held-ttyUSB0 /dev/held-ttyUSB1
# /dev lists the newest link first: the bill line is made last, so port probing meets it first.
pair() {
    socat pty,raw,echo=0,link="$1" pty,raw,echo=0,link="$2" & pids+=($!)
    for i in $(seq 100); do
        [ -e "$1" ] && [ -e "$2" ] && return
        sleep 0.05
    done
    echo "serial-devices.sh: socat links did not appear" >&2; exit 1
}
pair /dev/ttyUSB1 "$run/cctalk-port"
pair /dev/ttyUSB0 "$run/bill-port"

# A pty keeps CS8 whatever is asked, and glibc's tcsetattr then fails (EINVAL) when no requested change
# took, so Mono's SerialPort.Open at 7E1 (the bill probe) fails once the line is already at 9600.
# Setting the near ends back to another speed (no effect on a pty's data) lets every probe open.
# A withdrawn link (held by the host) makes stty fail: the loop goes on.
( set +e; while sleep 0.1; do stty -F /dev/ttyUSB0 38400; stty -F /dev/ttyUSB1 38400; done ) 2>/dev/null & pids+=($!)

echo "serial-devices.sh: bill /dev/ttyUSB0, cctalk /dev/ttyUSB1, run folder $run, MONO_CONFIG=$MONO_CONFIG"
mono "$exe" "$run/bill-port" "$run/cctalk-port" /dev/ttyUSB0 /dev/ttyUSB1 & pids+=($!)
wait $!
