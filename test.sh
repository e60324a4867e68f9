#!/bin/sh
# Builds both parts and runs all their tests: the window program's on Mono under Xvfb (with a
# window manager, so that the keys it sends reach its window), with the stand-ins of stubs/window.
set -e
cd "$(dirname "$0")"
dotnet build tests/Window/WindowTests.vbproj -nologo -v q
sh stubs/window/lay-out.sh run
cd run
rm -f standins.log
# XIM off: Mono's X input method lookup crashes on the keys SendKeys sends.
MONO_WINFORMS_XIM_STYLE=disabled MONO_IOMAP=all PATH="$PWD/bin:$PATH" xvfb-run -a sh -c \
  'matchbox-window-manager -use_titlebar no & sleep 1; mono ../tests/Window/bin/Debug/net48/WindowTests.exe'
cd ..
# The camera plug-in: builds it, its host's stand-ins and example, and runs its tests.
dotnet test tests/Plugin/Plugin.Tests.csproj -nologo
