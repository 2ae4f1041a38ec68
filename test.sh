#!/usr/bin/env bash
# Builds the program, the library, its example and the stand-ins, then runs every test: the
# program's under Xvfb, each with xunit's console runner in its own output folder.
set -uo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
for project in EscPosDrucker/Tests Lib/Tests Lib/example; do
    dotnet build "$project" -nologo -v q || exit 1
done
log=$(mktemp)
status=0
(cd EscPosDrucker/Tests/bin/Debug/net48 && xvfb-run -a mono xunit.console.exe EscPosDrucker.Tests.dll -noappdomain -parallel none) 2>&1 | tee -a "$log" || status=1
(cd Lib/Tests/bin/Debug/net48 && mono xunit.console.exe Lib.Tests.dll -noappdomain -parallel none) 2>&1 | tee -a "$log" || status=1
awk -F'[:,]' '/Total: /{t+=$2; f+=$4+$6; s+=$8} END {printf "%d passed, %d failed, %d skipped\n", t-f-s, f, s; exit (t == 0)}' "$log" || status=1
rm -f "$log"
exit $status
