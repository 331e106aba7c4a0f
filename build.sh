#!/bin/bash
# Builds the native stand-ins and every project, then runs every test (under Xvfb, for the Windows Forms parts).
set -eo pipefail
cd "$(dirname "$0")"
cmake -S stubs/native -B build/native >/dev/null && cmake --build build/native >/dev/null
export LD_LIBRARY_PATH="$PWD/build/native${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}" MONO_IOMAP=all
dotnet build Enterprise.sln -v q -nologo -clp:ErrorsOnly
xvfb() { xvfb-run -a -n $((100 + RANDOM % 800)) -s "-screen 0 1280x1024x24 -noreset" "$@"; }
# one test assembly at a time (-m:1): Mono's test hosts crashed now and then when many ran at once
status=0
xvfb dotnet test Enterprise.sln --no-build -nologo -m:1 2>&1 | tee build/test.log || status=1
# a test host that crashed (its assembly has no summary) runs once more, alone, and that run decides
crashed=$(awk '/^Test run for / { d = $4 } /(Passed|Failed)!  - Failed:/ { d = "" } /Test Run Aborted/ { if (d) print d; d = "" }' build/test.log)
if [ -n "$crashed" ]; then
  status=0
  for dll in $crashed; do
    project=$(ls "${dll%%/bin/*}"/*.??proj)
    echo "test host crashed: $project runs again"
    xvfb dotnet test "$project" --no-build -nologo 2>&1 | tee -a build/test.log || status=1
  done
fi
awk -v status=$status '/(Passed|Failed)!  - Failed:/ { for (i = 1; i <= NF; i++) { if ($i == "Failed:") f += $(i+1); if ($i == "Passed:") p += $(i+1) } }
     END { printf "tests: %d passed, %d failed\n", p, f; exit (f > 0 || status) }' build/test.log
