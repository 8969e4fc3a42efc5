#!/bin/bash
# Stand-in for the banknote reader (a device, not rebuilt): starts it on a socat pty pair.
# Uso: avvia_lettore.sh [--primo-piano] <cartella> [opzioni del lettore simulato ...]
#  - builds stubs/libptyshim.so and stubs/LettoreSimulato when missing or older than their sources;
#  - n = <cartella>/Config.ini [Seriale] com= (default 1);
#  - socat pty,raw,echo=0,link=<cartella>/COMn pty,raw,echo=0,link=<cartella>/COMn.device
#  - starts the stand-in (mono, libptyshim.so preloaded) on COMn.device, with --config
#    <cartella>/lettore.ini if that file exists, then the given options (e.g. --indirizzo 29);
#  - log in <cartella>/lettore.log; pids in <cartella>/lettore.pid (PID_SOCAT=, PID_LETTORE=),
#    also printed; returns once the stand-in is ready (its log says "pronto").
# Commands to the stand-in: echo "reset" >> <cartella>/COMn.device.cmd
# Stop both: stubs/ferma_lettore.sh <cartella>
# --primo-piano: the stand-in runs in the foreground (log here, commands from stdin), and socat
# is stopped when it ends.
set -e
STUBS=$(cd "$(dirname "$0")" && pwd)
PRIMO_PIANO=0
if [ "$1" = "--primo-piano" ]; then PRIMO_PIANO=1; shift; fi
if [ -z "$1" ] || [ ! -d "$1" ]; then sed -n 2,14p "$0" >&2; exit 2; fi
DIR=$(cd "$1" && pwd); shift

if [ -f "$DIR/lettore.pid" ]; then
  . "$DIR/lettore.pid"
  if kill -0 "${PID_LETTORE:-0}" 2>/dev/null || kill -0 "${PID_SOCAT:-0}" 2>/dev/null; then
    echo "avvia_lettore: già avviato in $DIR (lettore.pid)" >&2; exit 1
  fi
fi

if [ ! -f "$STUBS/libptyshim.so" ] || [ "$STUBS/ptyshim.c" -nt "$STUBS/libptyshim.so" ]; then
  gcc -shared -fPIC -o "$STUBS/libptyshim.so" "$STUBS/ptyshim.c" -ldl
fi
PROG="$STUBS/LettoreSimulato"
EXE="$PROG/bin/Debug/net48/LettoreSimulato.exe"
if [ ! -f "$EXE" ] || [ -n "$(find "$PROG" -maxdepth 1 -type f \( -name '*.vb' -o -name '*.vbproj' -o -name '*.ini' \) -newer "$EXE")" ]; then
  if ! USCITA=$(dotnet build "$PROG/LettoreSimulato.vbproj" -nologo -v q 2>&1); then
    echo "$USCITA" >&2; exit 1
  fi
  touch "$EXE"
fi

COM=$(sed 's/\r$//; 1s/^\xEF\xBB\xBF//' "$DIR/Config.ini" 2>/dev/null | awk -F= '
  /^[ \t]*\[/ { s = tolower($0); gsub(/[ \t\[\]]/, "", s); next }
  s == "seriale" { k = tolower($1); gsub(/[ \t]/, "", k); if (k == "com") { v = $2; gsub(/[ \t]/, "", v); print v; exit } }')
case "$COM" in ''|*[!0-9]*) COM=1 ;; esac
LINK="$DIR/COM$COM"

rm -f "$LINK" "$LINK.device"
socat pty,raw,echo=0,link="$LINK" pty,raw,echo=0,link="$LINK.device" 2>>"$DIR/socat.log" &
PID_SOCAT=$!
for _ in $(seq 50); do [ -e "$LINK" ] && [ -e "$LINK.device" ] && break; sleep 0.1; done
if [ ! -e "$LINK.device" ]; then echo "avvia_lettore: socat non è partito" >&2; kill "$PID_SOCAT" 2>/dev/null; exit 1; fi

ARGS=(--porta "$LINK.device")
[ -f "$DIR/lettore.ini" ] && ARGS+=(--config "$DIR/lettore.ini")
export LD_PRELOAD="$STUBS/libptyshim.so"

if [ $PRIMO_PIANO = 1 ]; then
  echo "PID_SOCAT=$PID_SOCAT" > "$DIR/lettore.pid"
  trap 'kill $PID_SOCAT 2>/dev/null; rm -f "$DIR/lettore.pid"' EXIT
  mono "$EXE" "${ARGS[@]}" "$@"
  exit
fi

mono "$EXE" "${ARGS[@]}" "$@" > "$DIR/lettore.log" 2>&1 < /dev/null &
PID_LETTORE=$!
printf 'PID_SOCAT=%s\nPID_LETTORE=%s\n' "$PID_SOCAT" "$PID_LETTORE" | tee "$DIR/lettore.pid"
for _ in $(seq 300); do
  grep -q " pronto: " "$DIR/lettore.log" 2>/dev/null && exit 0
  kill -0 "$PID_LETTORE" 2>/dev/null || break
  sleep 0.1
done
echo "avvia_lettore: il lettore simulato non è pronto; $DIR/lettore.log:" >&2
tail -20 "$DIR/lettore.log" >&2
kill "$PID_LETTORE" "$PID_SOCAT" 2>/dev/null
rm -f "$DIR/lettore.pid"
exit 1
