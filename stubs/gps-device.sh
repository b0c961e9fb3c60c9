#!/usr/bin/env bash
# Starts the stand-in GPS unit (stubs/GpsDevice) behind a pseudo-terminal pair made by socat.
#   stubs/gps-device.sh nmea   [log file]       [interval ms] [once]   replays an NMEA-0183 log
#   stubs/gps-device.sh garmin [waypoint file]                         plays a Garmin binary unit
# The host's end of the line is $GPS_PORT (default /tmp/gpsA); point a port at it with
# FENBEREX_COM3=/tmp/gpsA (see stubs/coredll). The unit talks on $GPS_DEVICE_END (/tmp/gpsB).
# Runs until killed (Ctrl-C or kill <pid>), or until a Garmin unit is told to power off;
# then both ends go.
set -e
here="$(cd "$(dirname "$0")" && pwd)"
mode="${1:-nmea}"; shift || true
case "$mode" in
  nmea) data="${1:-$here/data/sample.nmea}" ;;
  garmin) data="${1:-$here/data/waypoints.txt}" ;;
  *) echo "usage: $0 nmea|garmin [data file] [interval ms] [once]" >&2; exit 2 ;;
esac
shift || true
port="${GPS_PORT:-/tmp/gpsA}"; far="${GPS_DEVICE_END:-/tmp/gpsB}"
exe="${FENBEREX_OUT:+$FENBEREX_OUT/bin/GpsDevice}"; exe="${exe:-$here/GpsDevice/bin}/Debug/net48/GpsDevice.exe"
[ -f "$exe" ] || dotnet build "$here/GpsDevice/GpsDevice.vbproj" >/dev/null
socat pty,raw,echo=0,link="$port" pty,raw,echo=0,link="$far" &
socat_pid=$!
unit_pid=
trap 'kill $unit_pid $socat_pid 2>/dev/null; wait 2>/dev/null' EXIT
trap 'exit 130' INT TERM
for _ in $(seq 50); do [ -e "$port" ] && [ -e "$far" ] && break; sleep 0.1; done
echo "GPS unit ($mode, $data) on $port"
mono "$exe" "$mode" "$far" "$data" "$@" &
unit_pid=$!
wait $unit_pid
