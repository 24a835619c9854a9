#!/usr/bin/env bash
# Builds every part and runs all tests under Mono (a display from Xvfb when none is set);
# closes with "N passed, N failed".
set -uo pipefail
cd "$(dirname "$0")/.."
./build.sh || exit 1
dotnet build tests/retriever/pdmRetrieverTests.csproj -nologo -v q -clp:ErrorsOnly || exit 1
cp build/bin/libpdmwin.so build/tests/
if [ -z "${DISPLAY:-}" ]; then
  Xvfb :97 -screen 0 1280x1024x24 >/dev/null 2>&1 &
  XVFB=$!
  export DISPLAY=:97
  sleep 1
fi
export MONO_IOMAP=all
RUNNER=$(ls -d ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net472)/xunit.console.exe
: > build/tests/result.txt
for assembly in pdmTests pdmRetrieverTests; do
  mono "$RUNNER" "build/tests/$assembly.dll" -noshadow -parallel none -verbose 2>&1 | tee -a build/tests/result.txt
done
[ -n "${XVFB:-}" ] && kill "$XVFB"
total=$(sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\), Skipped: \([0-9]*\).*/\1 \2 \3 \4/p' build/tests/result.txt | awk '{t+=$1; e+=$2; f+=$3; s+=$4} END {print t, e, f, s}')
read -r t e f s <<< "${total:-0 1 0 0}"
echo "$((t - f - s)) passed, $((f + e)) failed"
[ "$((f + e))" -eq 0 ] && [ "$t" -gt 0 ]
