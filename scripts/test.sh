#!/bin/bash
# Builds, installs and starts everything, resets the databases, runs every test.
set -e
cd "$(dirname "$0")/.."
RESET=1 bash scripts/start.sh
dotnet test tests/
