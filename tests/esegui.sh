#!/bin/bash
# Compila il programma e i test e li esegue con xunit sotto Mono (Xvfb se manca un display).
set -e
cd "$(dirname "$0")/.."
dotnet build tests/TeldeNor.Tests/TeldeNor.Tests.vbproj -nologo -v q
gcc -shared -fPIC -o stubs/libptyshim.so stubs/ptyshim.c -ldl
RUNNER=$(ls -d ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net472)
# Il dialogo di import si apre sul Desktop, e i dialoghi di Mono vi ripiegano: su una macchina senza
# desktop (Xvfb) la cartella manca e Mono ferma il dialogo con un avviso.
mkdir -p ~/Desktop
cd tests/TeldeNor.Tests/bin/Debug/net48
# Il runner gira da qui: Application.StartupPath e' la sua cartella, e Files\, LOG\... restano sotto tests/.
cp "$RUNNER"/xunit.console.exe* "$RUNNER"/xunit.runner.*.dll .
export MONO_IOMAP=all LD_PRELOAD=$(cd ../../../../../stubs && pwd)/libptyshim.so
if [ -z "$DISPLAY" ]; then
  exec xvfb-run -a mono xunit.console.exe TeldeNor.Tests.dll "$@"
fi
exec mono xunit.console.exe TeldeNor.Tests.dll "$@"
