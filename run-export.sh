#!/usr/bin/env bash
# Runs CourtExportCon against the SQL Server stand-in (stubs/SqlServerStandIn): builds if needed,
# starts the stand-in on a database made from database/*.sql (a new file each time unless
# --db FILE names one), runs the program with the arguments given, then stops the stand-in.
# Usage: ./run-export.sh [--db FILE] -t CCIS -c ELMWOOD -e cv -df 03/04/2024 -dt 03/08/2024
set -euo pipefail
cd "$(dirname "$0")"
db=""
if [ "${1:-}" = "--db" ]; then db=$2; shift 2; fi
[ -n "$db" ] || db=$(mktemp -u /tmp/courtexport-XXXXXX.db)
dotnet build CourtExport.slnx -nologo -v q >/dev/null
port=$(sed -n 's/.*Data Source=[^,]*,\([0-9]*\);.*/\1/p' 001_CourtExportCon/src/App.config)
log=$(mktemp /tmp/standin-XXXXXX.log)
dotnet stubs/SqlServerStandIn/bin/Debug/net10.0/SqlServerStandIn.dll "$port" "$db" database/*.sql >"$log" 2>&1 &
standin=$!
trap 'kill $standin 2>/dev/null || true' EXIT
for _ in $(seq 1 100); do grep -q listening "$log" && break; sleep 0.2; done
grep -q listening "$log" || { cat "$log"; exit 1; }
dotnet 001_CourtExportCon/src/bin/Debug/net10.0/CourtExportCon.dll "$@" </dev/null
echo "database: $db"
