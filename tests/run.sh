#!/usr/bin/env bash
# The test command: installs what the client needs here (as root), builds the client, the PCL stand-in and
# the tests, starts Xvfb when there is no display and the stand-in server on a folder of the tests' own,
# and runs the tests under Mono.
set -eu
cd "$(dirname "$0")/.."
if ! dpkg -s mono-complete ca-certificates-mono xvfb xdotool xclip >/dev/null 2>&1; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mono-complete ca-certificates-mono xvfb xdotool xclip >/dev/null
fi
dotnet build -nologo -v q stubs/PCL/PCL.vbproj
dotnet build -nologo -v q tests/Tests.vbproj
www=$(mktemp -d)
mkdir -p "$www/PCL-Client" && cp stubs/PCL/bin/Debug/net48/PCL.exe "$www/PCL-Client/"
pids=""
trap 'kill $pids 2>/dev/null; rm -rf "$www"' EXIT
. stubs/up.sh "$www"
runner=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
STUB_WWW=$www MONO_IOMAP=all mono "$runner" tests/bin/Debug/net48/Tests.dll -parallel none
