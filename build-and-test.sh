#!/usr/bin/env bash
# Builds the whole tree, then runs every test under Mono on a virtual display. The C# tests run
# from their output folder, where the explorer.exe stand-in lies beside NorvoLio.exe.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build NorvoLio.slnx -c Release
packages=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
runner="$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
vbtests="$PWD/UserCustomizableToolStrip/tests/bin/Release/net48/UserCustomizableToolStrip.Tests.dll"
cd NorvoLio.Main/tests/bin/Release/net48
# A fresh HOME with a Desktop: Mono's file dialogs start in the last folder they saved in
# ~/.mono, else in ~/Desktop, and refuse a file while neither exists; test folders are deleted.
home=$(mktemp -d)
mkdir "$home/Desktop"
set +e
xvfb-run -a -s "-screen 0 1280x800x24" env HOME="$home" MONO_IOMAP=all mono "$runner" NorvoLio.Main.Tests.dll "$vbtests" | tee /tmp/norvolio-tests.log
status=${PIPESTATUS[0]}
set -e
awk '/Total:/ { gsub(",", ""); t += $3; e += $5; f += $7; s += $9 }
     END { printf "%d passed, %d failed, %d skipped\n", t - e - f - s, e + f, s }' /tmp/norvolio-tests.log
exit "$status"
