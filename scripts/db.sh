#!/usr/bin/env bash
# Starts the local PostgreSQL 15 cluster (installing it where missing), sets the postgres password
# and creates the database sytavan from src/db/schema.sql when it is not there.
set -e
cd "$(dirname "$0")/.."
if ! command -v pg_ctlcluster >/dev/null || [ ! -d /etc/postgresql/15/main ]; then
  apt-get update && apt-get install -y postgresql-15
fi
pg_ctlcluster 15 main start 2>/dev/null || pg_ctlcluster 15 main status >/dev/null
for i in $(seq 1 30); do pg_isready -q -h localhost && break; sleep 1; done
su postgres -c "psql -q -c \"ALTER USER postgres PASSWORD 'postgres'\""
if ! su postgres -c "psql -tAc \"SELECT 1 FROM pg_database WHERE datname = 'sytavan'\"" | grep -q 1; then
  su postgres -c "createdb sytavan"
  PGPASSWORD=postgres psql -q -h localhost -U postgres -d sytavan -v ON_ERROR_STOP=1 -f src/db/schema.sql
fi
