#!/usr/bin/env bash
# Builds everything and runs every test under Mono (and Xvfb, for the Windows program's tests).
# Xvfb runs with -noreset: by default it resets when its last client leaves, and a window opened
# just after libgdiplus closes its first display connection then lost its own.
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build crawler.slnx -nologo -v q -clp:ErrorsOnly
packages=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
runner="$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
tests=(002_xmlcore/tests/bin/Debug/net48/xml.core.Tests.dll 003_xmlindexer/tests/bin/Debug/net48/xml.indexer.Tests.dll)
[ -f 001_XMLWindows/tests/bin/Debug/net48/XML_Windows.Tests.dll ] && tests+=(001_XMLWindows/tests/bin/Debug/net48/XML_Windows.Tests.dll)
status=0
for t in "${tests[@]}"; do
  xvfb-run -a -s "-screen 0 1280x1024x24 -noreset" mono "$runner" "$t" -noappdomain -parallel none | tee /tmp/xunit-$$.log || status=1
  grep -E "Total: [0-9]+" /tmp/xunit-$$.log >> /tmp/xunit-total-$$.log || status=1
done
awk '{for(i=1;i<=NF;i++){if($i=="Total:")t+=$(i+1);if($i=="Errors:")e+=$(i+1);if($i=="Failed:")f+=$(i+1)}} END {gsub(",","",t); printf "%d passed, %d failed\n", t-f-e, f+e}' /tmp/xunit-total-$$.log
rm -f /tmp/xunit-$$.log /tmp/xunit-total-$$.log
exit $status
