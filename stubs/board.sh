#!/usr/bin/env bash
# Start command of the board stand-in (see README): sets up the SD card folder (/SD, and /sd
# linked to it), the network namespace netduino whose hosts file points the data services and time
# servers at this machine, the stand-in servers (stubs/Services, log run/services.log), and the
# FIFO COM2 in the program's working folder run/<part>; then runs the program in the foreground
# under Mono with MONO_IOMAP=all and standard input passed through, starting it again after
# PowerState.RebootDevice (exit code 3).
# Usage: stubs/board.sh 001|002|002-p1poort|003|004     (001: the library's example)
#        stubs/board.sh services                       (all but a program)
set -u
root=$(cd "$(dirname "$0")/.." && pwd)
run=$root/run
declare -A projects=(
  [001]=001_NetduinoMonitoring/example/Example.vbproj
  [002]=002_NetduinoP1Monitoring/src/NetduinoP1Monitoring/NetduinoP1Monitoring.vbproj
  [002-p1poort]=002_NetduinoP1Monitoring/src/NetduinoPlusApplication1/P1Poort/P1Poort.vbproj
  [003]=003_NetduinoPlusApplication1P1Poort/src/NetduinoPlusApplication1P1Poort.vbproj
  [004]=004_NetduinoPlusApplication1/src/NetduinoPlusApplication1.vbproj
  [services]=stubs/Services/Services.vbproj
)
part=${1:-}
[ -n "$part" ] && [ -n "${projects[$part]:-}" ] || { echo "usage: $0 001|002|002-p1poort|003|004|services" >&2; exit 2; }

# The program built from a project: built first when it is missing.
program() {
  local project=$root/${projects[$1]}
  local exe
  exe=$(dirname "$project")/bin/Debug/net48/$(basename "$project" .vbproj).exe
  [ -f "$exe" ] || dotnet build -v q "$project" >&2 || exit 1
  echo "$exe"
}

mkdir -p /SD "$run"
[ -e /sd ] || ln -s /SD /sd
ip netns list | grep -qw netduino || ip netns add netduino
ip netns exec netduino ip link set lo up
mkdir -p /etc/netns/netduino
echo "127.0.0.1 localhost api.pachube.com thingspeak.com api.thingspeak.com pvoutput.org emoncms.org nist1-ny.ustiming.org nist.time.nosc.us time-a.nist.gov
127.0.0.2 time.test" > /etc/netns/netduino/hosts   # time.test: the tests' own time server (tests/Shared)
: > /etc/netns/netduino/resolv.conf
if ! { [ -f "$run/services.pid" ] && kill -0 "$(cat "$run/services.pid")" 2>/dev/null; }; then
  services=$(program services)
  setsid ip netns exec netduino mono "$services" "$run/services.log" > "$run/services.out" 2>&1 < /dev/null &
  echo $! > "$run/services.pid"
  sleep 1
fi
[ "$part" = services ] && exit 0

exe=$(program "$part")
mkdir -p "$run/$part"
[ -p "$run/$part/COM2" ] || mkfifo "$run/$part/COM2"
cd "$run/$part" || exit 1
while :; do
  ip netns exec netduino env MONO_IOMAP=all mono "$exe"
  rc=$?
  [ $rc -eq 3 ] || exit $rc
done
