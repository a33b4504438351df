#!/bin/bash
# Starts SimpleIndexService (out/SimpleIndexService.exe) under mono-service in the background and
# returns once it is up; "run-service.sh stop" stops it (TERM to the lock file's PID) and waits.
# State lives in STATE=${SIMPLE_STATE:-<repo>/out/state}: registry/, eventlog/, winroot/ and the lock file
# SimpleIndexService.lock; the service's own output goes to SimpleIndexService.out there.
# The service runs through out/host/SimpleIndexService and jobs through out/host/SimpleIndex, copies of
# mono-sgen, so that other processes find them by those names.
set -u
ROOT=$(cd "$(dirname "$0")" && pwd)
OUT=$ROOT/out
STATE=${SIMPLE_STATE:-$OUT/state}
LOCK=$STATE/SimpleIndexService.lock
export MONO_REGISTRY_PATH=$STATE/registry MONO_EVENTLOG_TYPE=local:$STATE/eventlog MONO_IOMAP=all SystemRoot=$STATE/winroot

running() { [ -s "$LOCK" ] && kill -0 "$(cat "$LOCK")" 2>/dev/null; }

if [ "${1:-}" = stop ]; then
    running || { rm -f "$LOCK"; exit 0; }
    pid=$(cat "$LOCK")
    kill -TERM "$pid"
    for _ in $(seq 300); do kill -0 "$pid" 2>/dev/null || exit 0; sleep 0.1; done
    echo "SimpleIndexService ($pid) did not stop" >&2; exit 1
fi

running && { echo "SimpleIndexService is already running ($(cat "$LOCK"))"; exit 0; }
rm -f "$LOCK"
mkdir -p "$STATE/registry" "$STATE/eventlog" "$STATE/winroot" "$OUT/host"
for name in SimpleIndexService SimpleIndex; do
    cmp -s /usr/bin/mono-sgen "$OUT/host/$name" || cp /usr/bin/mono-sgen "$OUT/host/$name"
done
cd "$OUT"
setsid "$OUT/host/SimpleIndexService" /usr/lib/mono/4.5/mono-service.exe -l:"$LOCK" -d:"$OUT" \
    "$OUT/SimpleIndexService.exe" </dev/null >>"$STATE/SimpleIndexService.out" 2>&1 &
# Up once mono-service catches TERM (bit 15 of SigCgt): it sets that up only after OnStart has returned.
for _ in $(seq 300); do
    sig=$(awk '/^SigCgt/ {print $2}' "/proc/$!/status" 2>/dev/null) || break
    [ -s "$LOCK" ] && (( (16#$sig >> 14) & 1 )) && exit 0
    sleep 0.1
done
echo "SimpleIndexService did not start; see $STATE/SimpleIndexService.out" >&2; exit 1
