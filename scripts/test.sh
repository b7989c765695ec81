#!/usr/bin/env bash
# The test command: installs and starts what is needed, builds the solution, runs the tests.
set -euo pipefail
cd "$(dirname "$0")/.."
bash scripts/setup.sh
dotnet build OBRIVIA.sln -nologo -v q
if dotnet sln OBRIVIA.sln list | grep -q UnitTest; then
  dotnet test OBRIVIA.sln --no-build -nologo
fi
