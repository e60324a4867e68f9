#!/bin/sh
# Stand-in for the programs the window starts and that can't be had here: Chrome with its
# recording extension, and AirServer. lay-out.sh copies it under each name the window starts. A
# copy named *.exe writes a line with its arguments to standins.log in the run folder and keeps
# running under that name, so that the window's process check finds it; the copy at the AirServer
# shortcut's path starts the AirServer.exe beside it, as the shortcut would.
case "$0" in
  *.exe) ;;
  *) exec "$(dirname "$0")/AirServer.exe" "$@" ;;
esac
echo "$(basename "$0") $*" >> standins.log
# The name stays running in the background, as the real program does, and this start returns.
(trap 'kill $! 2>/dev/null; exit 0' TERM INT; sleep infinity & wait) > /dev/null 2>&1 &
