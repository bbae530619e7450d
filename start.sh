#!/usr/bin/env bash
# Starts the program as a user runs it: PostgreSQL up with the schema, built, run by mono on $DISPLAY
# (or on an Xvfb of its own when there is none), from the program's folder, with the terminal's port
# (stubs/handy/handy.sh port) linked there as COM<XmlPort>.
set -euo pipefail
cd "$(dirname "$0")"
source ./setup.sh
dotnet build src/DALDEVIA.vbproj -nologo -v q
cd src/bin/Debug/net48
"$ROOT/stubs/handy/handy.sh" port . &
port=$!
trap 'kill $port' EXIT
LD_PRELOAD="$ROOT/stubs/handy/ptymodem.so" mono DALDEVIA.exe
