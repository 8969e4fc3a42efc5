#!/bin/bash
# Stand-in for the banknote reader (a device, not rebuilt): stops the stand-in and socat that
# avvia_lettore.sh started in <cartella> (pids from <cartella>/lettore.pid).
DIR=${1:?uso: ferma_lettore.sh <cartella>}
[ -f "$DIR/lettore.pid" ] || exit 0
. "$DIR/lettore.pid"
[ -n "$PID_LETTORE" ] && kill "$PID_LETTORE" 2>/dev/null
[ -n "$PID_SOCAT" ] && kill "$PID_SOCAT" 2>/dev/null
rm -f "$DIR/lettore.pid"
exit 0
