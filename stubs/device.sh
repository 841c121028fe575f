#!/usr/bin/env bash
# Starts one stand-in device (DeviceStandIn) on a pseudo-terminal named PORT in the current
# folder, where LoadVUE opens it, and lists the port in the WMI stand-in's device table,
# DeviceTable.txt in the same folder, until the device is stopped (TERM or INT).
#   device.sh MODEL PORT LOAD [LOAD ...]
# MODEL: iload (a USB iLoad, Win32_SerialPort), ds2500 (Win32_SerialPort), and on an FTDI port
# (Win32_PnPEntity): fcm, ds3000, ftdi-iload. The VID/PIDs are those of src/My/Settings.settings.
model=$1 port=$2
shift 2
exe="$(cd "$(dirname "$0")" && pwd)/DeviceStandIn/bin/Debug/net48/DeviceStandIn.exe"
case $model in
  iload)  row=$(printf 'Win32_SerialPort\t%s\tUSB\\VID_04D8&PID_000A\\%s\tiLoad (%s)' "$port" "$port" "$port") ;;
  ds2500) row=$(printf 'Win32_SerialPort\t%s\tUSB\\VID_04D8&PID_F2C4\\%s\tDS2500 (%s)' "$port" "$port" "$port") ;;
  *)      row=$(printf 'Win32_PnPEntity\tFTDIBUS\\%s\tUSB\\VID_0403&PID_6001\\%s\tUSB Serial Port (%s)' "$port" "$port" "$port") ;;
esac
socat pty,link="$port",raw,echo=0 EXEC:"mono $exe ${model#ftdi-} $*" &
socat_pid=$!
stop() {
  kill $socat_pid 2>/dev/null
  wait $socat_pid
  ( flock 9; grep -vxF "$row" DeviceTable.txt > DeviceTable.new; mv DeviceTable.new DeviceTable.txt ) 9>DeviceTable.lock
  exit 0
}
trap stop TERM INT
until [ -e "$port" ]; do sleep 0.1; done
( flock 9; echo "$row" >> DeviceTable.txt ) 9>DeviceTable.lock
wait $socat_pid
stop
