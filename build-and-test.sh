#!/bin/bash
# Builds the solution and runs the xunit tests under Mono (under Xvfb when there is no display).
set -e -o pipefail
cd "$(dirname "$0")"
dotnet build DalraLin.sln -nologo -v q -clp:ErrorsOnly
export MONO_IOMAP=all
runner=$(ls "$(dotnet nuget locals global-packages -l | sed 's/^[^:]*: *//')"/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe)
cmd=(mono "$runner" tests/DalraLin.Tests/bin/Debug/DalraLin.Tests.dll -parallel none -noshadow -noappdomain "$@")
log=$(mktemp)
status=0
# Into a file, not a pipe: a stand-in process left behind by a failed test can't hold the output open.
if [ -z "$DISPLAY" ]; then xvfb-run -a -s "-screen 0 1024x768x24" "${cmd[@]}" > "$log" 2>&1 || status=$?; else "${cmd[@]}" > "$log" 2>&1 || status=$?; fi
cat "$log"
# The closing line in the plain form: N passed, N failed.
sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\), Skipped: \([0-9]*\).*/\1 \2 \3 \4/p' "$log" | \
  { read t e f s && echo "$((t - f - s)) passed, $((f + e)) failed, $s skipped" || echo "0 passed, 1 failed"; }
rm -f "$log"
exit $status
