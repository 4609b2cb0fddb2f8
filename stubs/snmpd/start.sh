#!/bin/sh
# SNMP device stand-in: runs Debian's snmpd on udp:127.0.0.1:161 with ONLY
# ./snmpd.conf (-C: no system/default config files), serving a printer's values.
#   ./start.sh          start (idempotent: does nothing if already answering)
#   ./start.sh stop     stop the instance started here (by its pidfile)
#   ./start.sh status   exit 0 if it answers snmpget
# Needs root (port 161) and apt packages: snmpd snmp.
# Log, pidfile and snmpd's persistent files (engine boots, v3 users) go to $SNMPD_RUN_DIR (default /tmp/ixmebex-snmpd).
set -u
HERE=$(cd "$(dirname "$0")" && pwd)
CONF="$HERE/snmpd.conf"
RUN_DIR=${SNMPD_RUN_DIR:-/tmp/ixmebex-snmpd}
LOG="$RUN_DIR/snmpd.log"
PIDFILE="$RUN_DIR/snmpd.pid"
SNMPD=${SNMPD:-$(command -v snmpd || echo /usr/sbin/snmpd)}

answers() {
    snmpget -v2c -c public -t 1 -r 0 -Ovq 127.0.0.1 .1.3.6.1.2.1.1.5.0 >/dev/null 2>&1
}

running_pid() {
    [ -f "$PIDFILE" ] || return 1
    pid=$(cat "$PIDFILE" 2>/dev/null)
    [ -n "$pid" ] && kill -0 "$pid" 2>/dev/null && echo "$pid"
}

case "${1:-start}" in
start)
    if answers; then
        echo "snmpd stand-in already answering on udp:127.0.0.1:161"
        exit 0
    fi
    mkdir -p "$RUN_DIR"
    if pid=$(running_pid); then
        echo "snmpd (pid $pid) running but not answering yet; waiting"
    else
        # -C: only the config given with -c; -Lf: log to file; -p: pidfile.
        # The listening address udp:127.0.0.1:161 comes from `agentaddress` in
        # snmpd.conf; giving it on the command line too makes snmpd bind it
        # twice and exit ("Error opening specified endpoint").
        # MIBS= : load no MIB text files (Debian ships few; all OIDs are numeric),
        # which keeps the log free of "Cannot find module" noise.
        # snmpd daemonizes itself (no -f), so it returns once forked.
        # SNMP_PERSISTENT_DIR: snmpd's persistent state stays in the run folder, not /var/lib/snmp.
        MIBS= SNMP_PERSISTENT_DIR="$RUN_DIR/persist" "$SNMPD" -C -c "$CONF" -Lf "$LOG" -p "$PIDFILE" || {
            echo "snmpd failed to start; see $LOG" >&2; exit 1; }
    fi
    i=0
    while [ $i -lt 50 ]; do
        if answers; then
            echo "snmpd stand-in answering on udp:127.0.0.1:161 (pid $(cat "$PIDFILE" 2>/dev/null))"
            exit 0
        fi
        i=$((i + 1)); sleep 0.2
    done
    echo "snmpd did not answer within 10s; see $LOG" >&2
    exit 1
    ;;
stop)
    if pid=$(running_pid); then
        kill "$pid"
        i=0
        while kill -0 "$pid" 2>/dev/null && [ $i -lt 50 ]; do i=$((i + 1)); sleep 0.1; done
        kill -0 "$pid" 2>/dev/null && kill -9 "$pid"
        rm -f "$PIDFILE"
        echo "snmpd stand-in stopped (pid $pid)"
    else
        echo "snmpd stand-in not running (no live pid in $PIDFILE)"
    fi
    ;;
status)
    if answers; then echo "answering"; exit 0; else echo "not answering"; exit 1; fi
    ;;
*)
    echo "usage: $0 [start|stop|status]" >&2; exit 2
    ;;
esac
