#!/bin/bash
# Avvia il programma: lo compila, avvia il lettore simulato (stubs/) su una coppia pty con il
# link COM<n> nella cartella del programma (n da Config.ini [Seriale] com, 1 di default) e poi
# il programma, con la libreria ptyshim precaricata e MONO_IOMAP=all. Xvfb solo se manca un display.
# Uso: bash avvia.sh [--senza-lettore] [opzioni del lettore simulato, es. --indirizzo 29]
set -e
cd "$(dirname "$0")"
ROOT=$(pwd)
DIR=$ROOT/src/bin/Debug/net48
dotnet build src/TeldeNor.vbproj -nologo -v q
if [ ! -f stubs/libptyshim.so ] || [ stubs/ptyshim.c -nt stubs/libptyshim.so ]; then
  gcc -shared -fPIC -o stubs/libptyshim.so stubs/ptyshim.c -ldl
fi
if [ "$1" = "--senza-lettore" ]; then
  shift
else
  bash stubs/ferma_lettore.sh "$DIR" >/dev/null 2>&1 || true
  bash stubs/avvia_lettore.sh "$DIR" "$@"
  trap 'bash "$ROOT/stubs/ferma_lettore.sh" "$DIR"' EXIT
fi
cd "$DIR"
export MONO_IOMAP=all LD_PRELOAD=$ROOT/stubs/libptyshim.so
if [ -z "$DISPLAY" ]; then
  xvfb-run -a mono TeldeNor.exe
else
  mono TeldeNor.exe
fi
