#!/usr/bin/env bash
# The test command: installs and starts what is needed, builds the solution, runs the tests.
set -euo pipefail
cd "$(dirname "$0")/.."
# Setup, build, and the web application on http://127.0.0.1:8080 that the HTTP tests call.
bash scripts/start.sh
if dotnet sln OBRIVIA.sln list | grep -q UnitTest; then
  dotnet test OBRIVIA.sln --no-build -nologo "$@"
fi
