#!/usr/bin/env bash
# Builds everything and runs the xunit tests under Mono (in a virtual display where none is set),
# ending with the count as "N passed, N failed".
cd "$(dirname "$0")/.."
dotnet build QRDABuilder.sln -nologo -v q -clp:ErrorsOnly || exit 1
packages=$(dotnet nuget locals global-packages --list | sed 's/^global-packages: //')
runner=(mono "$packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe" tests/bin/Debug/net48/QRDABuilder.Tests.dll -noshadow)
[ -n "$DISPLAY" ] || runner=(xvfb-run -a "${runner[@]}")
log=$(mktemp)
MONO_IOMAP=all "${runner[@]}" | tee "$log"
status=${PIPESTATUS[0]}
grep -o 'Total: [0-9]*, Errors: [0-9]*, Failed: [0-9]*, Skipped: [0-9]*' "$log" | tail -n 1 |
  awk -F'[:,] *' '{ print $2 - $4 - $6 - $8 " passed, " $4 + $6 " failed" }'
rm -f "$log"
exit "$status"
