#!/usr/bin/env bash
# Builds NetworkMonitor and starts it under Mono from a run folder (default: run/), in an Xvfb
# display when none is set. The program's fixed folder C:\DraroFen\NetworkMonitor is, on Linux,
# one folder of that name in the run folder; config.ini is written there only when none is
# there yet, with loopback addresses and the stand-ins of stubs/.
set -euo pipefail
root=$(cd "$(dirname "$0")" && pwd)
mkdir -p "${1:-$root/run}" && run=$(cd "${1:-$root/run}" && pwd)
app="$run/C:\\DraroFen\\NetworkMonitor"
mkdir -p "$app" "$run/vm/Logs" "$run/eventlog/System" "$run/eventlog/Application"
[ -e "$app/config.ini" ] || printf '%s\n' HaIpAddress=127.0.0.1 HaWebUrl=http://127.0.0.1:8123/ \
    RouterIpAddress=127.0.0.2 ExternalDnsIp=127.0.0.3 TimerIntervalMs=10000 \
    "VBoxManagePath=$root/stubs/VBoxManage" "VmFolder=$run/vm" > "$app/config.ini"
[ -e "$run/vm/Logs/VBox.log" ] || echo "$(date +%T.000000) VBox.log of the run folder: no VM runs on this machine" > "$run/vm/Logs/VBox.log"
# Never start with a config.ini that names an address off this machine.
for key in HaIpAddress RouterIpAddress ExternalDnsIp HaWebUrl; do
    if ! grep -qi "^ *$key *=" "$app/config.ini" ||
       grep -i "^ *$key *=" "$app/config.ini" | grep -qviE "= *(http://)?127\.0\.0\.[0-9]+([:/].*)? *$"; then
        echo "start.sh: $app/config.ini must name only 127.0.0.x for $key" >&2; exit 1
    fi
done
dotnet build "$root/src" -c Release -v q -nologo
export PATH="$root/stubs:$PATH" MONO_EVENTLOG_TYPE="local:$run/eventlog"
cd "$run"
if [ -n "${DISPLAY:-}" ]; then exec mono "$root/src/bin/Release/net48/NetworkMonitor.exe"
else exec xvfb-run -a -s "-screen 0 1280x800x24" mono "$root/src/bin/Release/net48/NetworkMonitor.exe"; fi
