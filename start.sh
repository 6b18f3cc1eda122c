#!/usr/bin/env bash
# Starts the program the way its users run it, with the SQL Server stand-in from stubs/ on
# 127.0.0.1:14333 (the port in src/App.config); the stand-in stops when the program ends.
cd "$(dirname "$0")"
dotnet build QRDABuilder.sln -nologo -v q -clp:ErrorsOnly || exit 1
export MONO_IOMAP=all
mono stubs/SqlServer/bin/Debug/net48/SqlServerStandIn.exe 14333 "$@" &
server=$!
trap 'kill $server' EXIT
for _ in $(seq 100); do (exec 3<>/dev/tcp/127.0.0.1/14333) 2>/dev/null && break; sleep 0.2; done
program=(mono src/bin/Debug/net48/melralinsolutionschirowriteqrdab.exe)
[ -n "$DISPLAY" ] || program=(xvfb-run -a "${program[@]}")
"${program[@]}"
