#!/usr/bin/env bash
# Installs what is missing, starts PostgreSQL 15 with the schema, builds, and runs the tests under Mono.
set -euo pipefail
cd "$(dirname "$0")"
source ./setup.sh
dotnet test tests/DALDEVIA.Tests
