#!/bin/sh
# Builds and starts the window program on Mono with its stand-ins (stubs/window), in the folder
# run/, under Xvfb where no display is set.
set -e
cd "$(dirname "$0")"
dotnet build src/App.vbproj -nologo -v q
sh stubs/window/lay-out.sh run
cd run
# XIM off: Mono's X input method lookup crashes on the keys SendKeys sends.
export MONO_WINFORMS_XIM_STYLE=disabled MONO_IOMAP=all PATH="$PWD/bin:$PATH"
if [ -n "$DISPLAY" ]; then exec mono ../src/bin/Debug/net48/App.exe; fi
exec xvfb-run -a mono ../src/bin/Debug/net48/App.exe
