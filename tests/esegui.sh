#!/bin/bash
# Compila il programma e i test e li esegue con xunit sotto Mono (Xvfb se manca un display).
set -e
cd "$(dirname "$0")/.."
dotnet build tests/TeldeNor.Tests/TeldeNor.Tests.vbproj -nologo -v q
gcc -shared -fPIC -o stubs/libptyshim.so stubs/ptyshim.c -ldl
RUNNER=$(ls -d ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net472)/xunit.console.exe
cd tests/TeldeNor.Tests/bin/Debug/net48
export MONO_IOMAP=all LD_PRELOAD=$(cd ../../../../../stubs && pwd)/libptyshim.so
if [ -z "$DISPLAY" ]; then
  exec xvfb-run -a mono "$RUNNER" TeldeNor.Tests.dll "$@"
fi
exec mono "$RUNNER" TeldeNor.Tests.dll "$@"
