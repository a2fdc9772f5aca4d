#!/usr/bin/env bash
# Installs what is needed, starts the database and the page's host, builds and runs the tests.
set -euo pipefail
cd "$(dirname "$0")/.."
scripts/install.sh
. scripts/services.sh
trap stop_all EXIT
start_db
dotnet build src/FennorenBillTransaction.vbproj
start_web
dotnet test tests/FennorenBillTransaction.Tests/FennorenBillTransaction.Tests.vbproj
