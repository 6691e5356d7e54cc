#!/bin/bash
# Stand-in support for the analyser's USB serial port: writes a Mono config that lets
# System.IO.Ports.SerialPort open a pseudo-terminal (the Analyser stand-in) by sending
# MonoPosixHelper's set_signal (modem lines, refused by a pty) to libc's sched_yield.
# Usage: MONO_CONFIG="$(bash stubs/serial-config.sh [OUTFILE])" mono ...
set -euo pipefail
out="${1:-$HOME/.cache/tseries/mono-config}"
lib="$(ldconfig -p | awk '/libMonoPosixHelper\.so / {print $NF; exit}')"
if [ -z "$lib" ]; then
  lib="$(find /usr/lib -name libMonoPosixHelper.so -print -quit 2>/dev/null)"
fi
[ -n "$lib" ] || { echo "serial-config.sh: libMonoPosixHelper.so not found" >&2; exit 1; }
lib="$(readlink -f "$lib")"
mkdir -p "$(dirname "$out")"
{
  grep -v '</configuration>' /etc/mono/config
  echo "	<dllmap dll=\"MonoPosixHelper\" target=\"$lib\" os=\"!windows\">"
  # Mono takes the library of the last-listed entry for every other MonoPosixHelper
  # function (Mono.Posix's signals, files...), so the libc entry goes first.
  echo "		<dllentry dll=\"libc.so.6\" name=\"set_signal\" target=\"sched_yield\"/>"
  for f in open_serial close_serial read_serial write_serial discard_buffer get_bytes_in_buffer \
           setup_baud_rate is_baud_rate_legal set_attributes get_signals breakprop poll_serial list_serial_devices; do
    echo "		<dllentry dll=\"$lib\" name=\"$f\" target=\"$f\"/>"
  done
  echo "	</dllmap>"
  echo "</configuration>"
} > "$out"
echo "$out"
