#!/usr/bin/env bash
# Starts or stops the service (KHBlobUploaderService) as its users run it here, under mono-service.
#   scripts/service.sh start   builds, puts KHBlobUploaderService.exe and KHBlobUploader.exe in one
#                              folder (.run/service), starts the stand-ins, makes the database
#                              "evlavel" (once) with the network folder .run/share, registers the
#                              console .run/evlavel with its sam.ini, and starts the service.
#   scripts/service.sh stop    stops it (OnStop writes "Stopped").
# The service's event log entries land in .run/eventlog/KHBlobUploaderServiceLog/N.log.
set -euo pipefail
cd "$(dirname "$0")/.."
RUN="$PWD/.run"
export MONO_IOMAP=all MONO_EVENTLOG_TYPE="local:$RUN/eventlog"

case "${1:-}" in
start)
    log=$(dotnet build KHBlobUploaderService/src/KHBlobUploaderService.vbproj -v q -nologo) || { echo "$log" >&2; exit 1; }
    log=$(dotnet build KHBlobUploader/src/KHBlobUploader.vbproj -v q -nologo) || { echo "$log" >&2; exit 1; }
    mkdir -p "$RUN/service" "$RUN/share"
    cp -r KHBlobUploader/src/bin/Debug/net48/. KHBlobUploaderService/src/bin/Debug/net48/. "$RUN/service/"
    scripts/services.sh start
    if ! su postgres -c "psql -p ${KH_PG_PORT:-5499} -lqt" | cut -d'|' -f1 | grep -qw evlavel; then
        scripts/services.sh createdb evlavel
        su postgres -c "psql -q -p ${KH_PG_PORT:-5499} -d evlavel -v folder='$RUN/share'" <<<"INSERT INTO dbo.SystemConfig (SCWPFolder) VALUES (:'folder');"
    fi
    scripts/services.sh console evlavel "$RUN/evlavel"
    csharp -e 'Microsoft.Win32.Registry.CurrentUser.CreateSubKey("software").Close();' >/dev/null
    mono-service -l:"$RUN/service.lock" -d:"$RUN/service" "$RUN/service/KHBlobUploaderService.exe"
    echo "started; event log: $RUN/eventlog/KHBlobUploaderServiceLog"
    ;;
stop)
    if [ -f "$RUN/service.lock" ]; then
        pid=$(cat "$RUN/service.lock")
        kill "$pid" 2>/dev/null || true
        while kill -0 "$pid" 2>/dev/null; do sleep 0.2; done
        rm -f "$RUN/service.lock"
    fi
    echo stopped
    ;;
*)
    echo "usage: $0 start|stop" >&2
    exit 2
    ;;
esac
