#!/bin/bash
# Starts the config app out/SimpleIndexServiceConfig.exe under Mono (and Xvfb when no DISPLAY is set),
# with the same state as run-service.sh: STATE=${SIMPLE_STATE:-<repo>/out/state} holds registry/, eventlog/,
# winroot/ and the service's lock file. The installutil.exe stand-in (out/installutil.exe, from
# stubs/InstallUtil) is placed where the app's install line finds it under SystemRoot.
# Arguments go to the app: "run-config.sh /u" uninstalls the service and exits.
set -u
ROOT=$(cd "$(dirname "$0")" && pwd)
OUT=$ROOT/out
STATE=${SIMPLE_STATE:-$OUT/state}
export SIMPLE_STATE=$STATE MONO_REGISTRY_PATH=$STATE/registry MONO_EVENTLOG_TYPE=local:$STATE/eventlog \
    MONO_IOMAP=all SystemRoot=$STATE/winroot
IU=$SystemRoot/Microsoft.NET/Framework/v2.0.50727
mkdir -p "$MONO_REGISTRY_PATH" "$STATE/eventlog" "$IU"
cp "$OUT/installutil.exe" "$IU/installutil.exe"
if [ -n "${DISPLAY:-}" ]; then
    exec mono "$OUT/SimpleIndexServiceConfig.exe" "$@"
fi
exec xvfb-run -a mono "$OUT/SimpleIndexServiceConfig.exe" "$@"
