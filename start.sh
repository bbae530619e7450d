#!/usr/bin/env bash
# Starts the program as a user runs it: PostgreSQL up with the schema, built, run by mono on $DISPLAY
# (or on an Xvfb of its own when there is none), from the program's folder.
set -euo pipefail
cd "$(dirname "$0")"
source ./setup.sh
dotnet build src/DALDEVIA.vbproj -nologo -v q
cd src/bin/Debug/net48
mono DALDEVIA.exe
