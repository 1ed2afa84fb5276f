#!/usr/bin/env bash
# ./live.sh test  - builds Live and runs its tests;  ./live.sh start - starts Live.
# Both start the stand-ins (stubs/SqlServer on 127.0.0.1:1433, stubs/LiveService on localhost:8090) when they are
# not running, and Xvfb with the openbox window manager when DISPLAY is unset. Everything they write goes under run/ (or $LIVE_RUN).
set -euo pipefail
cd "$(dirname "$0")"
root=$PWD
run=${LIVE_RUN:-$root/run}
export MONO_IOMAP=all LIVE_RECEIPTS=$run/receipts
# Live's lock and log paths (c:\ms\sellerionet, C:\Ms\SelleRioNet) map to these folders under Mono.
mkdir -p "$run/c:/ms/sellerionet" "$run/C:/Ms/SelleRioNet" "$LIVE_RECEIPTS"
listening() { (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null; }
standin() { # port project args...
  local port=$1 name=$2; shift 2
  listening "$port" && return
  dotnet build "stubs/$name" -nologo -v q
  nohup mono "stubs/$name/bin/Debug/net48/$name.exe" "$@" > "$run/$name.log" 2>&1 &
  for _ in $(seq 50); do listening "$port" && return; sleep 0.2; done
  echo "$name did not start; see $run/$name.log" >&2; exit 1
}
standin 1433 SqlServer "$run/databases" "$root/src/Live.sql"
standin 8090 LiveService "$LIVE_RECEIPTS"
if [ -z "${DISPLAY:-}" ]; then
  # A window manager, so that windows can be maximized and minimized.
  Xvfb :99 -screen 0 1024x768x24 > "$run/xvfb.log" 2>&1 &
  export DISPLAY=:99
  sleep 1
  openbox > "$run/openbox.log" 2>&1 &
fi
case "${1:-}" in
  test) cd "$run" && dotnet test "$root/tests" ;;
  start) dotnet build src -nologo -v q && cd "$run" && mono "$root/src/bin/Debug/net48/Live.exe" ;;
  *) echo "usage: ./live.sh test | start" >&2; exit 2 ;;
esac
