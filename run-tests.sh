#!/usr/bin/env bash
# Builds the solution and runs the tests, starting PostgreSQL 15 on 127.0.0.1:5432 when it is down.
set -euo pipefail
cd "$(dirname "$0")"
if [ -z "${TEST_DB:-}" ]; then
  if ! command -v pg_ctlcluster >/dev/null || [ ! -d /usr/lib/postgresql/15 ]; then
    apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq postgresql >/dev/null
  fi
  if ! pg_lsclusters -h | grep -q '^15 *main .*online'; then
    pg_ctlcluster 15 main start
  fi
  su postgres -c "psql -qc \"ALTER USER postgres PASSWORD 'postgres'\"" >/dev/null
fi
dotnet test Services.slnx --logger "console;verbosity=normal"
