#!/bin/bash
# A small stand-in for SQL Server (which can't be had here): this starts a private PostgreSQL 15 on
# 127.0.0.1:54330 and the TDS stand-in (SqlServerStandIn, Visual Basic) on 127.0.0.1:14330, which the program's
# SqlClient talks to. It (re)creates the database holzliste, runs db/schema.sql and stubs/demo-data.sql (when they
# exist) and points OPTIONEN PFAD_TEMPLATES at <repo>/templates. Running it again stops the earlier instances first.
# Logs: /tmp/holzliste-pg.log, /tmp/holzliste-sqlserver.log. Stop with stop.sh.
set -e
HERE="$(cd "$(dirname "${BASH_SOURCE[0]}")" && pwd)"
REPO="$(cd "$HERE/../.." && pwd)"
PGBIN=/usr/lib/postgresql/15/bin
PGDATA=/tmp/holzliste-pg
PGPORT=54330
PORT=14330
LOG=/tmp/holzliste-sqlserver.log
PGLOG=/tmp/holzliste-pg.log

"$HERE/stop.sh"

as_pg() { if [ "$(id -u)" = 0 ]; then runuser -u postgres -- "$@"; else "$@"; fi; }
psql_() { PGOPTIONS="-c client_min_messages=warning" psql -X -q -v ON_ERROR_STOP=1 -h 127.0.0.1 -p $PGPORT -U postgres "$@"; }

rm -rf "$PGDATA" "$PGLOG"
mkdir -p "$PGDATA"
[ "$(id -u)" = 0 ] && chown postgres:postgres "$PGDATA"
as_pg $PGBIN/initdb -D "$PGDATA" -U postgres --auth=trust -E UTF8 --locale=C.UTF-8 >/dev/null
as_pg $PGBIN/pg_ctl -D "$PGDATA" -l "$PGLOG" -w -s \
    -o "-c listen_addresses=127.0.0.1 -p $PGPORT -k $PGDATA" start
psql_ -d postgres -c "DROP DATABASE IF EXISTS holzliste WITH (FORCE)" \
    -c "CREATE DATABASE holzliste TEMPLATE template0 ENCODING 'UTF8' LOCALE_PROVIDER icu ICU_LOCALE 'de-DE' LOCALE 'C.UTF-8'"

dotnet build "$HERE/SqlServer.vbproj" -c Release -nologo -v q -clp:ErrorsOnly >/dev/null || {
    dotnet build "$HERE/SqlServer.vbproj" -c Release -nologo -v q -clp:ErrorsOnly; exit 1; }

ARGS=()
for f in "$REPO/db/schema.sql" "$REPO/stubs/demo-data.sql"; do
    [ -f "$f" ] && ARGS+=(--script "$f")
done
nohup dotnet "$HERE/bin/Release/net10.0/SqlServerStandIn.dll" $PORT "${ARGS[@]}" >"$LOG" 2>&1 &
echo $! > /tmp/holzliste-sqlserver.pid

for i in $(seq 1 600); do
    grep -q "^listening on" "$LOG" 2>/dev/null && break
    if ! kill -0 "$(cat /tmp/holzliste-sqlserver.pid)" 2>/dev/null; then
        echo "SQL Server stand-in did not start:" >&2; cat "$LOG" >&2; exit 1
    fi
    sleep 0.2
done
grep -q "^listening on" "$LOG" || { echo "SQL Server stand-in did not come up in time" >&2; cat "$LOG" >&2; exit 1; }
grep "SCRIPT ERROR" "$LOG" >&2 || true

if [ "$(psql_ -d holzliste -tAc "SELECT to_regclass('optionen') IS NOT NULL")" = t ]; then
    T="${REPO//\'/\'\'}/templates"
    psql_ -d holzliste -c "UPDATE optionen SET text_value = '$T' WHERE property_name ILIKE 'PFAD_TEMPLATES'" \
        -c "INSERT INTO optionen (property_name, text_value) SELECT 'PFAD_TEMPLATES', '$T' WHERE NOT EXISTS (SELECT 1 FROM optionen WHERE property_name ILIKE 'PFAD_TEMPLATES')"
fi
echo "SQL Server stand-in: 127.0.0.1,$PORT (PostgreSQL 127.0.0.1:$PGPORT, database holzliste)"
