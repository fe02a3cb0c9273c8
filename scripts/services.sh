#!/usr/bin/env bash
# Starts or stops the stand-ins that the tests and the start commands need.
#   scripts/services.sh start   PostgreSQL cluster 15/kh on 127.0.0.1:$KH_PG_PORT (trust on loopback,
#                               role "root" and the role of the user running it), Azurite's blob
#                               service on 127.0.0.1:10000 (data in .run/azurite), and the OLE DB
#                               stand-in's provider key HKEY_CLASSES_ROOT\MSOLEDBSQL.
#   scripts/services.sh stop    stops Azurite and the cluster.
#   scripts/services.sh createdb NAME   a new database NAME with db/schema.sql.
#   scripts/services.sh console NAME DIR   registers DIR as the Evlavel console, its sam.ini
#                               naming database NAME (the role of the user running the program).
set -euo pipefail
cd "$(dirname "$0")/.."
PG_PORT="${KH_PG_PORT:-5499}"
mkdir -p .run

psql_admin() { su postgres -c "PGOPTIONS=--client-min-messages=warning psql -q -v ON_ERROR_STOP=1 -p $PG_PORT $*"; }

case "${1:-}" in
start)
    if ! pg_lsclusters -h | awk '{print $1"/"$2}' | grep -qx "15/kh"; then
        pg_createcluster 15 kh -p "$PG_PORT" -- --auth=trust >/dev/null
    fi
    pg_ctlcluster 15 kh start >/dev/null 2>&1 || pg_ctlcluster 15 kh status >/dev/null
    for role in root "$(id -un)"; do
        psql_admin "-c \"DO \\\$\\\$BEGIN IF NOT EXISTS (SELECT 1 FROM pg_roles WHERE rolname = '$role') THEN CREATE ROLE \\\"$role\\\" LOGIN SUPERUSER; END IF; END\\\$\\\$\""
    done
    # The OLE DB stand-in's setup: the provider key that KHData looks for, as a provider's
    # installer would write it.
    csharp -e 'Microsoft.Win32.Registry.ClassesRoot.CreateSubKey("MSOLEDBSQL").Close();' >/dev/null
    if ! (exec 3<>/dev/tcp/127.0.0.1/10000) 2>/dev/null; then
        mkdir -p .run/azurite
        nohup node_modules/.bin/azurite-blob --blobHost 127.0.0.1 --blobPort 10000 --location .run/azurite \
            --skipApiVersionCheck --loose >.run/azurite.log 2>&1 </dev/null &
        echo $! >.run/azurite.pid
        for _ in $(seq 1 60); do (exec 3<>/dev/tcp/127.0.0.1/10000) 2>/dev/null && break; sleep 0.5; done
    fi
    ;;
stop)
    if [ -f .run/azurite.pid ]; then
        pid=$(cat .run/azurite.pid)
        kill "$pid" 2>/dev/null || true
        # Azurite closes its service on SIGTERM but its process may linger.
        for _ in $(seq 1 20); do kill -0 "$pid" 2>/dev/null || break; sleep 0.25; done
        kill -9 "$pid" 2>/dev/null || true
        rm -f .run/azurite.pid
    fi
    pg_ctlcluster 15 kh stop >/dev/null 2>&1 || true
    ;;
createdb)
    psql_admin "-c 'DROP DATABASE IF EXISTS \"$2\" WITH (FORCE)' -c 'CREATE DATABASE \"$2\"'"
    su postgres -c "psql -q -v ON_ERROR_STOP=1 -p $PG_PORT -d '$2'" <db/schema.sql >/dev/null
    ;;
console)
    mkdir -p "$3"
    printf '[database]\nserver=127.0.0.1\nport=%s\ndatabase=%s\nWindowsLogon=1\n' "$PG_PORT" "$2" >"$3/sam.ini"
    csharp -e "var k = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(@\"SOFTWARE\Evlavel\"); k.SetValue(\"Console\", \"$3/Evlavel.exe\"); k.Close();" >/dev/null
    ;;
*)
    echo "usage: $0 start|stop|createdb NAME|console NAME DIR" >&2
    exit 2
    ;;
esac
