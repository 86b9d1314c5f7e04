#!/usr/bin/env bash
# Builds everything and runs all tests. Starts PostgreSQL (if it is down) and the SQL Server
# stand-in for the run, and stops what it started.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build FenvoRix.OnSiteService.slnx
started_postgres=
if ! pg_lsclusters -h | grep -q ' online '; then
  pg_ctlcluster 15 main start
  started_postgres=1
fi
runuser -u postgres -- psql -qc "ALTER USER postgres PASSWORD 'postgres'" >/dev/null
dotnet stubs/SqlServerStandIn/bin/Debug/net10.0/SqlServerStandIn.dll &
standin=$!
cleanup() {
  kill "$standin" 2>/dev/null || true
  if [ -n "$started_postgres" ]; then pg_ctlcluster 15 main stop; fi
}
trap cleanup EXIT
for _ in $(seq 50); do (echo > /dev/tcp/127.0.0.1/14330) 2>/dev/null && break; sleep 0.2; done
dotnet test FenvoRix.OnSiteService.slnx --no-build
