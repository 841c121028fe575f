#!/usr/bin/env bash
# Starts LoadVUE through the launcher, with the stand-in devices named on the command line:
#   loadvue.sh [MODEL:PORT:LOAD[,LOAD...]] ...     e.g. loadvue.sh iload:COM3:12500 fcm:COM4:7.25
# It runs in the folder run/, which holds the ports and the device table. Under X without a
# window manager it starts openbox, for the splash scans when Windows Forms' Activated comes.
root=$(cd "$(dirname "$0")/.." && pwd)
bin=$root/stubs/Launcher/bin/Debug/net48
[ -e "$bin/LoadVUE.Launcher.exe" ] && [ -e "$root/stubs/DeviceStandIn/bin/Debug/net48/DeviceStandIn.exe" ] ||
  { dotnet build "$root/stubs/Launcher" -nologo -v q && dotnet build "$root/stubs/DeviceStandIn" -nologo -v q; } || exit 1
mkdir -p "$root/run" && cd "$root/run" || exit 1
rm -f DeviceTable.txt
bash "$root/stubs/mono-serial.sh" > mono-serial.config
devices=()
for spec in "$@"; do
  IFS=: read -r model port loads <<< "$spec"
  bash "$root/stubs/device.sh" "$model" "$port" ${loads//,/ } &
  devices+=($!)
done
until [ "$(cat DeviceTable.txt 2>/dev/null | wc -l)" -ge $# ]; do sleep 0.2; done
if [ -n "$DISPLAY" ]; then openbox & wm=$!; fi
mono --config mono-serial.config "$bin/LoadVUE.Launcher.exe"
status=$?
kill "${devices[@]}" $wm 2>/dev/null
wait
exit $status
