#!/bin/bash
# A small stand-in for SQL Server (which can't be had here): stops the TDS stand-in and the private PostgreSQL 15
# that start.sh started (by their pid files).
PIDFILE=/tmp/holzliste-sqlserver.pid
if [ -f $PIDFILE ]; then
    PID=$(cat $PIDFILE)
    if grep -q SqlServerStandIn /proc/$PID/cmdline 2>/dev/null; then
        kill $PID; for i in $(seq 1 50); do kill -0 $PID 2>/dev/null || break; sleep 0.1; done
    fi
    rm -f $PIDFILE
fi
if [ -f /tmp/holzliste-pg/postmaster.pid ]; then
    if [ "$(id -u)" = 0 ]; then
        runuser -u postgres -- /usr/lib/postgresql/15/bin/pg_ctl -D /tmp/holzliste-pg -m fast -w -s stop || true
    else
        /usr/lib/postgresql/15/bin/pg_ctl -D /tmp/holzliste-pg -m fast -w -s stop || true
    fi
fi
exit 0
