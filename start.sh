#!/usr/bin/env bash
# Builds and starts ElviRen under Mono (under Xvfb where there is no display), with the stand-ins
# for the hosts these machines lack (see README):
#   bash start.sh [--bin CODE] [--device CODE VERSION GENERATION] [--server]
#   --bin CODE      the device definition beside the program: CODE.bin (default: mn; '' for none)
#   --device ...    the reflectometer's stand-in on /dev/ttyUSB0 (needs root), e.g. QFX 2.23 2;
#                   generation 1 is an old device, 2 a new one. It writes its flash, once the
#                   update starts the firmware, to the temp folder's reflectometer_flash.img
#   --server        the download server's stand-in on 127.0.0.1:8080, set as the proxy
set -euo pipefail
cd "$(dirname "$0")"
bin=mn
device=()
server=no
while [ $# -gt 0 ]; do
    case "$1" in
        --bin) bin=$(echo "$2" | tr '[:upper:]' '[:lower:]'); shift 2 ;;
        --device) device=("$2" "$3" "$4"); shift 4 ;;
        --server) server=yes; shift ;;
        *) echo "unknown option $1" >&2; exit 2 ;;
    esac
done
for project in src/ElviRen.vbproj stubs/Reflectometer/Reflectometer.vbproj stubs/DownloadServer/DownloadServer.vbproj; do
    dotnet build "$project" -nologo -v q >/dev/null
done
program="$PWD/src/bin/Debug/net48"
rm -f "$program"/*.bin
[ -z "$bin" ] || : > "$program/$bin.bin"
stand_ins=()
trap 'kill "${stand_ins[@]}" 2>/dev/null; [ ${#device[@]} -eq 0 ] || rm -f /dev/ttyUSB0' EXIT
if [ ${#device[@]} -gt 0 ]; then
    mono stubs/Reflectometer/bin/Debug/net48/Reflectometer.exe "${device[@]}" /dev/ttyUSB0 "${TMPDIR:-/tmp}/reflectometer_flash.img" &
    stand_ins+=($!)
fi
unset http_proxy
if [ "$server" = yes ]; then
    mono stubs/DownloadServer/bin/Debug/net48/DownloadServer.exe stubs/downloads 8080 &
    stand_ins+=($!)
    export http_proxy=http://127.0.0.1:8080
fi
sleep 1
export MONO_IOMAP=all LD_PRELOAD="$program/libserialpty.so"
if [ -z "${DISPLAY:-}" ]; then
    xvfb-run -a mono "$program/ElviRen.exe"
else
    mono "$program/ElviRen.exe"
fi
