#!/usr/bin/env bash
# Installs Mono when it is missing, builds the example and runs it: example/run.sh OUTPUT_FOLDER [Bookmark=Value ...]
set -euo pipefail
command -v mono >/dev/null || { apt-get update && DEBIAN_FRONTEND=noninteractive apt-get install -y mono-complete libgdiplus; }
dotnet build "$(dirname "$0")/Example.vbproj" -o "$(dirname "$0")/bin/out" >/dev/null
MONO_IOMAP=all mono "$(dirname "$0")/bin/out/Example.exe" "$@"
