#!/bin/sh
# Builds and runs the KE Multimeter's tests under Mono and Xvfb, in the German Windows-1252 locale. They
# start the program, socat pty pairs and the device stand-in themselves. Exits non-zero on failure.
cd "$(dirname "$0")" || exit 1
. ../../Multimeter/ke-locale.sh
dotnet build -nologo -v q KEMultimeter.Tests.vbproj || exit 1
runner=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe
log=${TMPDIR:-/tmp}/ke-tests.log
for try in 1 2; do
  xvfb-run -a mono "$runner" bin/Debug/net48/KEMultimeter.Tests.dll -noappdomain -parallel none "$@" >"$log" 2>&1
  rc=$?
  # Now and then, under load, Mono fails to open Xvfb's display: that run tested nothing.
  grep -q 'Could not open display' "$log" || break
done
cat "$log"
awk '/Total: /{gsub(",","");t=$3;f=$5+$7;s=$9} END{if(t!="") print "KEMultimeter: " t-f-s " passed, " f " failed, " s " skipped"}' "$log"
exit $rc
