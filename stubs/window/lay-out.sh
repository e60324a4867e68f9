#!/bin/sh
# Lays the window program's stand-ins where it starts them (see standin.sh), and the user's
# Desktop\zoomlinkbtn.txt where it reads it under MONO_IOMAP=all: under the run folder, $1.
set -e
here=$(cd "$(dirname "$0")" && pwd)
run=${1:-run}
chrome="/program files (x86)/Google/Chrome/Application"
airserver="/ProgramData/Microsoft/Windows/Start Menu/Programs/AirServer Universal (x64)"
mkdir -p "$chrome" "$airserver" "$run/bin" "$run/C:/Users/$(id -un)/Desktop"
install -m 755 "$here/standin.sh" "$chrome/chrome.exe"
install -m 755 "$here/standin.sh" "$run/bin/chrome.exe"
install -m 755 "$here/standin.sh" "$airserver/AirServer.exe"
install -m 755 "$here/standin.sh" "$airserver/AirServer Universal (x64)"
link="$run/C:/Users/$(id -un)/Desktop/zoomlinkbtn.txt"
[ -e "$link" ] || echo "--new-window https://meeting.example/j/1234567890" > "$link"
