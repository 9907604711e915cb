#!/usr/bin/env bash
# Runs the built service found in the folder given (default: the service's build output) under
# mono-service in the foreground until it is stopped: kill $(cat FOLDER/service.lock) runs OnStop.
# It runs in a private mount namespace that hides the machine's console ports (/dev/ttyS*) from
# the service's serial port probing, with Mono set up for the serial stand-ins' pseudo-terminals.
set -eu
here=$(cd "$(dirname "$0")" && pwd)
dir=$(cd "${1:-$here/../serBookingKiosk/bin/Debug/net48}" && pwd)
MONO_CONFIG=$(bash "$here/mono-config.sh")
export MONO_CONFIG
exec unshare -m sh -c 'for p in /dev/ttyS*; do [ -e "$p" ] && mount --bind /dev/null "$p"; done
exec mono-service --no-daemon -l:"$1/service.lock" -d:"$1" "$1/serBookingKiosk.exe"' sh "$dir"
