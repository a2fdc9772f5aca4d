#!/usr/bin/env bash
# Installs what is needed, starts the database, builds and serves the page until it is ended
# (Ctrl+C), then stops all it started.
set -euo pipefail
cd "$(dirname "$0")/.."
scripts/install.sh
. scripts/services.sh
trap stop_all EXIT
trap 'exit 0' INT TERM
start_db
dotnet build src/FennorenBillTransaction.vbproj
start_web
echo "The bill is served at $PAGE_URL"
wait
