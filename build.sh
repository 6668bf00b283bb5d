#!/usr/bin/env bash
# Installs what the build and the program need (Mono, Xvfb, gcc; xclip, the other program on the
# clipboard in the tests), then builds the program, its stand-ins in stubs/ and the tests. Used by
# test.sh and start.sh.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)

missing=()
command -v mono >/dev/null 2>&1 || missing+=(mono-complete)
command -v Xvfb >/dev/null 2>&1 || missing+=(xvfb xauth)
command -v gcc >/dev/null 2>&1 || missing+=(gcc)
command -v xclip >/dev/null 2>&1 || missing+=(xclip)
if [ ${#missing[@]} -gt 0 ]; then
  export DEBIAN_FRONTEND=noninteractive
  apt-get update -qq
  apt-get install -y -qq "${missing[@]}" >/dev/null
fi
command -v dotnet >/dev/null 2>&1 || { echo "build.sh: the .NET SDK (dotnet) is needed to build" >&2; exit 1; }

export DOTNET_CLI_TELEMETRY_OPTOUT=1 DOTNET_NOLOGO=1
dotnet build "$here/tests/JalmetraCryptoCard.Tests/JalmetraCryptoCard.Tests.vbproj" -nologo -v q
dotnet build "$here/stubs/UpdateService/UpdateService.vbproj" -nologo -v q
