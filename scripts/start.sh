#!/usr/bin/env bash
# The start command: installs what is needed, starts PostgreSQL with fresh databases and builds the solution.
set -euo pipefail
cd "$(dirname "$0")/.."
bash scripts/setup.sh
dotnet build OBRIVIA.sln -nologo -v q
echo "PostgreSQL is running with the configuration, data and ERP databases (obrivia_conf, obrivia_data, obrivia_erp)."
