#!/usr/bin/env bash
# Installs what is missing, builds, starts the services as start.sh does, runs the tests, stops what it started.
set -euo pipefail
source "$(dirname "${BASH_SOURCE[0]}")/start.sh"
install_missing
build
trap stop_services EXIT
start_services
dotnet test "$ROOT/tests/Backend.Tests.vbproj" --no-build -nologo
