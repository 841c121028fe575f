#!/usr/bin/env bash
# Builds LoadVUE, its stand-ins and its tests, and runs the tests under mono in the tests' bin
# folder, which holds the stand-in devices' ports and device table. Give it an X display (the
# README runs it under xvfb-run); it starts openbox there, for Windows Forms' Activated.
root=$(cd "$(dirname "$0")/.." && pwd)
dotnet build "$root/tests/LoadVUE.Tests" -nologo -v q -clp:ErrorsOnly || exit 1
cd "$root/tests/LoadVUE.Tests/bin/Debug/net48" || exit 1
rm -f DeviceTable.txt LoadVUE.ini
bash "$root/stubs/mono-serial.sh" > mono-serial.config
# openbox leaves at once where a window manager runs already.
if [ -n "$DISPLAY" ]; then openbox & wm=$!; sleep 1; fi
runner=$(find "$(dotnet nuget locals global-packages -l | sed 's/^[^:]*: *//')" -path '*xunit.runner.console/2.9.3/tools/net452/xunit.console.exe')
# A run that hangs is stopped, well within CI's time.
timeout 1800 mono --debug --config mono-serial.config "$runner" LoadVUE.Tests.dll -parallel none -noshadow "$@" | tee test-output.txt
status=${PIPESTATUS[0]}
[ -n "$wm" ] && kill $wm
# The runner's totals as a plain closing line.
awk '/Total:/ { gsub(",", ""); t=$3; e=$5; f=$7; s=$9; print t-e-f-s " passed, " e+f " failed, " s " skipped" }' test-output.txt
exit $status
