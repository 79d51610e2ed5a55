#!/usr/bin/env bash
# Installs Mono when it is missing, builds the tests and runs them with xunit's console runner.
set -euo pipefail
cd "$(dirname "$0")"
command -v mono >/dev/null || { apt-get update && DEBIAN_FRONTEND=noninteractive apt-get install -y mono-complete libgdiplus; }
dotnet build DorneRen.Tests.vbproj
runner="$(dotnet nuget locals global-packages --list | sed 's/^global-packages: //')/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
set +e
MONO_IOMAP=all mono "$runner" bin/Debug/net48/DorneRen.Tests.dll | tee bin/results.txt
status=${PIPESTATUS[0]}
set -e
awk -F'[:,]' '/Total:/ { print $2 - $4 - $6 - $8 " passed, " $4 + $6 " failed" }' bin/results.txt
exit "$status"
