#!/usr/bin/env bash
# The start command: builds the client and the PCL stand-in, serves stubs/www with the stand-in server,
# starts Xvfb when there is no display, then runs the client from its build folder under Mono.
set -eu
cd "$(dirname "$0")/.."
dotnet build -nologo -v q src/EvnoRa.vbproj
dotnet build -nologo -v q stubs/PCL/PCL.vbproj
cp stubs/PCL/bin/Debug/net48/PCL.exe stubs/www/PCL-Client/
pids=""
trap 'kill $pids 2>/dev/null' EXIT
. stubs/up.sh stubs/www
cd src/bin/Debug/net48
code=0
MONO_IOMAP=all mono "Plain Craft Launcher 2.exe" || code=$?
echo "exit code: $code"
