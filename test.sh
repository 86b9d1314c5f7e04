#!/usr/bin/env bash
# Builds everything and runs all tests. Starts PostgreSQL (if it is down), the SQL Server
# stand-in and an SMTP server that stores mail in a Maildir, and stops what it started.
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
export ONSITE_TEST_MAILDIR
ONSITE_TEST_MAILDIR=$(mktemp -d)
mkdir -p "$ONSITE_TEST_MAILDIR"/{tmp,new,cur}
/usr/bin/python3 -m aiosmtpd -n -l 127.0.0.1:2525 -c aiosmtpd.handlers.Mailbox "$ONSITE_TEST_MAILDIR" &
smtp=$!
cleanup() {
  kill "$standin" "$smtp" 2>/dev/null || true
  rm -rf "$ONSITE_TEST_MAILDIR"
  if [ -n "$started_postgres" ]; then pg_ctlcluster 15 main stop; fi
}
trap cleanup EXIT
for port in 14330 2525; do
  for _ in $(seq 50); do (echo > /dev/tcp/127.0.0.1/$port) 2>/dev/null && break; sleep 0.2; done
done
dotnet test FenvoRix.OnSiteService.slnx --no-build
