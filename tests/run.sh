#!/usr/bin/env bash
# The test command: installs what is missing, builds, and runs the tests under Mono.
set -euo pipefail
cd "$(dirname "$0")/.."
need=""
for p in mono-devel libmono-system-windows-forms4.0-cil xvfb xauth; do
  dpkg -s "$p" >/dev/null 2>&1 || need="$need $p"
done
if [ -n "$need" ]; then
  apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $need >/dev/null
fi
dotnet build example/Example.vbproj -nologo -v q
dotnet build tests/Plugin2.Tests.vbproj -nologo -v q
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
HOME=$(mktemp -d) MONO_IOMAP=all PATH="$PWD/stubs:$PATH" \
  xvfb-run -a mono "$runner" tests/bin/Debug/net48/Plugin2.Tests.dll -parallel none
