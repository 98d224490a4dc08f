#!/usr/bin/env bash
# Starts or stops the web service: fastcgi-mono-server4 serving the site and nginx in front of it,
# at http://127.0.0.1:8080/Service1.asmx (port 8080 on every address).
#   scripts/service.sh start [folder]   builds the site if needed, makes the databases if missing
#   scripts/service.sh stop [folder]
# The folder (the project's own unless given) holds the site in src; the databases lie in the
# folder database beside it, and the logs, the process ids and the temp folder in the folder run.
set -euo pipefail
root=$(cd "$(dirname "$0")/.." && pwd)
base=$(cd "${2:-$root}" && pwd)
site=$base/src
run=$base/run
db=$base/database/Solvavio

stop() {
    local pids=() pid
    for name in nginx fastcgi; do
        if [ -f "$run/$name.pid" ]; then
            pid=$(cat "$run/$name.pid")
            kill "$pid" 2>/dev/null && pids+=("$pid")
            rm -f "$run/$name.pid"
        fi
    done
    # Returns when they have ended (up to 30 s each), so that ports 8080 and 9123 are free again.
    for pid in "${pids[@]}"; do
        for _ in $(seq 300); do
            kill -0 "$pid" 2>/dev/null || break
            sleep 0.1
        done
    done
}

case "${1:-}" in
start)
    [ -f "$site/bin/ContaCynebexWebService.dll" ] ||
        dotnet build "$site/ContaCynebexWebService.vbproj" -nologo -v q -clp:ErrorsOnly
    mkdir -p "$db" "$run/tmp" "$run/logs"
    [ -f "$db/WebFraContaUsers.mdb" ] || sqlite3 "$db/WebFraContaUsers.mdb" < "$root/sql/WebFraContaUsers.sql"
    [ -f "$db/ContaCynebex.mdb" ] || sqlite3 "$db/ContaCynebex.mdb" < "$root/sql/ContaCynebex.sql"
    stop
    # The code builds file paths with backslashes (MONO_IOMAP); its temp folder is run/tmp.
    MONO_IOMAP=all TMPDIR="$run/tmp" setsid fastcgi-mono-server4 /applications=/:"$site" \
        /socket=tcp:127.0.0.1:9123 > "$run/logs/fastcgi.log" 2>&1 < /dev/null &
    echo $! > "$run/fastcgi.pid"
    nginx -p "$run/" -c "$root/conf/nginx.conf" -e "$run/logs/error.log"
    # The WSDL answers once the service is loaded.
    for _ in $(seq 120); do
        if curl -sf -o /dev/null "http://127.0.0.1:8080/Service1.asmx?WSDL"; then
            echo "Service at http://127.0.0.1:8080/Service1.asmx"
            exit 0
        fi
        sleep 1
    done
    echo "The service did not start; see $run/logs" >&2
    stop
    exit 1
    ;;
stop)
    stop
    ;;
*)
    echo "usage: $0 start|stop [folder]" >&2
    exit 2
    ;;
esac
