#!/usr/bin/env bash
# Builds everything, starts the stand-in card terminal and TRU Link endpoint on loopback, then the
# example till. Closing the till's window stops all three. Arguments go to the card terminal
# (--menu, --limit 50.00, ...). With no display it runs under Xvfb.
set -e
cd "$(dirname "$0")/.."
dotnet build Card_Payment_Acquiring_PI.sln -nologo -v q
mono stubs/CardTerminal/bin/Debug/net48/CardTerminal.exe "$@" &
mono stubs/TRULinkEndpoint/bin/Debug/net48/TRULinkEndpoint.exe &
trap 'kill $(jobs -p) 2>/dev/null' EXIT
cd examples/Till/bin/Debug/net48
if [ -n "$DISPLAY" ]; then mono Till.exe; else xvfb-run -a -s "-screen 0 1280x800x24" mono Till.exe; fi
