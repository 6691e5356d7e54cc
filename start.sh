#!/usr/bin/env bash
# Starts the PC host under Mono. With arguments, it first plugs in the analyser stand-in
# (stubs/Analyser) with them, e.g. ./start.sh --model T200 --resonance 14200, and unplugs it
# when the program ends. Without a display it runs under Xvfb.
set -u
cd "$(dirname "$0")"
[ -f src/bin/Debug/net48/TSeriesPCHost.exe ] || dotnet build TSeriesPCHost.slnx || exit 1
if [ $# -gt 0 ]; then
  mono stubs/Analyser/bin/Debug/net48/Analyser.exe "$@" & analyser=$!
  sleep 2
fi
export MONO_IOMAP=all MONO_CONFIG="$(bash stubs/serial-config.sh)"
if [ -n "${DISPLAY:-}" ]; then
  mono src/bin/Debug/net48/TSeriesPCHost.exe
else
  xvfb-run -a -s "-screen 0 1280x1024x24" mono src/bin/Debug/net48/TSeriesPCHost.exe
fi
[ -n "${analyser:-}" ] && kill -TERM "$analyser" 2>/dev/null
exit 0
