#!/usr/bin/env bash
# Builds the example and the geocoder stand-in, starts the geocoder, and watches the shipped flight
# through ENGINE (SimConnect62615, FSUIPC or XPlane) on the simulator stand-in.
# Usage: examples/FlightMonitor/run.sh ENGINE [SCENARIO]
set -eu
cd "$(dirname "$0")/../.."
engine="${1:-SimConnect62615}"
scenario="${2:-}"
if [ -z "$scenario" ]; then
    if [ "$engine" = XPlane ]; then scenario=examples/flight-xplane.csv; else scenario=examples/flight-fsx.csv; fi
fi
dotnet build examples/FlightMonitor -nologo -v q >/dev/null
dotnet build stubs/Geocoder -nologo -v q >/dev/null
port=18765
mono stubs/Geocoder/bin/Debug/Geocoder.exe "$port" >/dev/null &
geocoder=$!
trap 'kill $geocoder' EXIT
sleep 1
http_proxy="http://127.0.0.1:$port" xvfb-run -a -s "-screen 0 1024x768x24 -noreset" mono examples/FlightMonitor/bin/Debug/FlightMonitor.exe "$engine" "$scenario"
