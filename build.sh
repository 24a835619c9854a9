#!/usr/bin/env bash
# Builds every part into build/: the assemblies in build/bin, and each program as its own
# executable (mkbundle --simple) with its .exe.config in build/app, where the programs start
# each other. Needs what README.md installs.
set -euo pipefail
cd "$(dirname "$0")"
BIN=build/bin
APP=build/app
mkdir -p "$BIN" "$APP"

gcc -shared -fPIC -O2 -Wall -o "$BIN/libpdmwin.so" stubs/pdmwin/pdmwin.c

PROGRAMS="pdmConsole/src/pdmConsole.vbproj
pdmSub2/src/pdmSub2.vbproj
pdmSub3/src/pdmSub3.vbproj
pdmClientEndRequest/src/pdmClientEndRequest.vbproj
pdmClientInit/src/pdmClientInit.vbproj
pdmOldDataCleanUp/src/pdmOldDataCleanUp.vbproj
pdm/src/pdm.csproj
pdmWatcher/src/pdmWatcher.vbproj
pdmSub1/src/pdmSub1.vbproj"
for proj in $PROGRAMS; do
  dotnet build "$proj" -nologo -v q -clp:ErrorsOnly
done

for proj in $PROGRAMS; do
  name=$(basename "$proj" .vbproj)
  name=$(basename "$name" .csproj)
  exe=$(sed -n 's:.*<AssemblyName>\(.*\)</AssemblyName>.*:\1:p' "$proj")
  exe=${exe:-$name}
  # Assemblies loaded only by name (the resource reader) go in too.
  rm -f "$APP/$exe.exe"
  mkbundle --simple -o "$APP/$exe.exe" "$BIN/$exe.exe" "$BIN"/*.dll -L "$BIN" --library "$BIN/libpdmwin.so" \
    --machine-config /etc/mono/4.5/machine.config --config /etc/mono/config >/dev/null
  cp "$BIN/$exe.exe.config" "$APP/"
done
cp "$BIN/libpdmwin.so" "$APP/"
