#!/usr/bin/env bash
# Builds the service and its tests, serves a copy of the site as scripts/service.sh does, on fresh
# databases made from the SQL scripts, and runs the tests from a network namespace of their own
# (a veth pair, 169.254.77.1 and .2), so that the service sees a caller on another host, as its
# users are. Ends everything it started. Needs root (ip netns), and port 8080 free.
set -euo pipefail
root=$(cd "$(dirname "$0")/.." && pwd)
work=$(mktemp -d)
chmod 755 "$work"  # nginx's workers keep large bodies in its run folder
ns=ccws-tests
export DOTNET_NOLOGO=1 DOTNET_CLI_TELEMETRY_OPTOUT=1

cleanup() {
    bash "$root/scripts/service.sh" stop "$work" || true
    ip netns del "$ns" 2>/dev/null || true
    ip link del ccws-host 2>/dev/null || true
    rm -rf "$work"
}
trap cleanup EXIT

dotnet build "$root/src/ContaCynebexWebService.vbproj" -nologo -v q -clp:ErrorsOnly
dotnet build "$root/tests/ContaCynebexWebService.Tests.vbproj" -nologo -v q -clp:ErrorsOnly

mkdir -p "$work/src" "$work/database/Solvavio"
cp -r "$root/src/." "$work/src/"
db=$work/database/Solvavio
sqlite3 "$db/WebFraContaUsers.mdb" < "$root/sql/WebFraContaUsers.sql"
sqlite3 "$db/WebFraContaUsers.mdb" < "$root/tests/usuarios.sql"
sqlite3 "$db/ContaCynebex.mdb" < "$root/sql/ContaCynebex.sql"
sqlite3 "$db/Vacia.mdb" < "$root/sql/ContaCynebex.sql"
bash "$root/scripts/service.sh" start "$work"
# The first call comes from this machine, as the README's example does; the tests then call from
# another host, and the service must still treat them as such.
curl -sf -o /dev/null http://127.0.0.1:8080/Service1.asmx -H 'Content-Type: text/xml; charset=utf-8' \
    -H 'SOAPAction: "http://www.tempuri.org/Service1.asmx/getEmpr"' \
    --data '<?xml version="1.0" encoding="utf-8"?><soap:Envelope xmlns:soap="http://schemas.xmlsoap.org/soap/envelope/"><soap:Body><getEmpr xmlns="http://www.tempuri.org/Service1.asmx"><usuario><usuario>demo</usuario><contrasenya>demo</contrasenya></usuario></getEmpr></soap:Body></soap:Envelope>'

ip netns del "$ns" 2>/dev/null || true  # left by a run that was cut short
ip netns add "$ns"
ip link add ccws-host type veth peer name ccws-guest
ip link set ccws-guest netns "$ns"
ip addr add 169.254.77.1/30 dev ccws-host
ip link set ccws-host up
ip netns exec "$ns" ip addr add 169.254.77.2/30 dev ccws-guest
ip netns exec "$ns" ip link set ccws-guest up
ip netns exec "$ns" ip link set lo up

status=0
ip netns exec "$ns" env SERVICE_URL=http://169.254.77.1:8080 \
    dotnet test "$root/tests/ContaCynebexWebService.Tests.vbproj" --no-build \
    --logger "console;verbosity=normal" | tee "$work/test.log" || status=$?
passed=$(sed -n 's/^ *Passed: *\([0-9]*\)$/\1/p' "$work/test.log" | tail -1)
failed=$(sed -n 's/^ *Failed: *\([0-9]*\)$/\1/p' "$work/test.log" | tail -1)
echo "tests: ${passed:-0} passed, ${failed:-0} failed"
exit $status
