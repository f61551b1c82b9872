#!/usr/bin/env bash
# Builds and runs every test, against the service stand-in in stubs/, started here and stopped at the end.
set -euo pipefail
cd "$(dirname "$0")/.."
bash stubs/start.sh
trap 'bash stubs/stop.sh' EXIT
dotnet test tests
