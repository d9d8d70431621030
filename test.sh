#!/usr/bin/env bash
# Builds everything and runs all the tests: the program's (VB, under Mono and Xvfb) and
# NativeSync's (C#).
set -uo pipefail
cd "$(dirname "$0")"
./setup.sh || exit 1
dotnet build Livraisons.sln -v quiet -nologo || exit 1
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
(cd 001_Livraisons/tests/bin/Debug/net48 &&
  MONO_IOMAP=all xvfb-run -a mono "$runner" Livraisons.Tests.dll -noshadow) | tee /tmp/livraisons-tests.log
vb=${PIPESTATUS[0]}
dotnet test 002_NativeSync/tests --no-build -nologo | tee /tmp/nativesync-tests.log
cs=${PIPESTATUS[0]}
summary=$(grep -h "Total:" /tmp/livraisons-tests.log | tail -1)
total=$(sed -E 's/.*Total: ([0-9]+).*/\1/' <<<"$summary")
failed=$(( $(sed -E 's/.*Errors: ([0-9]+).*/\1/' <<<"$summary") + $(sed -E 's/.*Failed: ([0-9]+).*/\1/' <<<"$summary") ))
skipped=$(sed -E 's/.*Skipped: ([0-9]+).*/\1/' <<<"$summary")
cspassed=$(grep -hoE "Passed: +[0-9]+" /tmp/nativesync-tests.log | grep -oE "[0-9]+" | tail -1)
csfailed=$(grep -hoE "Failed: +[0-9]+" /tmp/nativesync-tests.log | grep -oE "[0-9]+" | tail -1)
echo "$(( ${total:-0} - ${failed:-0} - ${skipped:-0} + ${cspassed:-0} )) passed, $(( ${failed:-0} + ${csfailed:-0} )) failed"
[ "$vb" -eq 0 ] && [ "$cs" -eq 0 ]
