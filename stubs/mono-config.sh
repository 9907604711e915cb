#!/bin/bash
# Prints the path of a copy of Mono's config whose MonoPosixHelper line maps set_signal to a harmless
# function, so SerialPort.Open works on a pty (shared/NOTES.md). Made once, in DIR (default /tmp).
# Use: export MONO_CONFIG=$(stubs/mono-config.sh [DIR])
set -e
copy="${1:-/tmp}/mono-config-pty"
if [ ! -s "$copy" ]; then
    mkdir -p "$(dirname "$copy")"
    sed 's|^\(\s*\)<dllmap dll="MonoPosixHelper" .*$|\1<dllmap dll="MonoPosixHelper" target="$mono_libdir/libMonoPosixHelper.so" os="!windows"><dllentry dll="libMonoPosixHelper.so" name="set_signal" target="Mono_Posix_Syscall_WIFSIGNALED"/></dllmap>|' \
        /etc/mono/config > "$copy.$$"
    grep -q 'name="set_signal"' "$copy.$$" || { rm -f "$copy.$$"; echo "mono-config.sh: no MonoPosixHelper line in /etc/mono/config" >&2; exit 1; }
    mv -f "$copy.$$" "$copy"
fi
echo "$copy"
