#!/usr/bin/env bash
# Installs and starts PostgreSQL 15 when needed, creates the role welnono and the database
# (welnono, or $WELNONO_DB) when missing, and loads schema.sql then seed.sql, so every run
# starts from the same data.
set -euo pipefail
db=${WELNONO_DB:-welnono}
here=$(cd "$(dirname "$0")" && pwd)
if ! command -v pg_ctlcluster >/dev/null 2>&1 || [ ! -d /usr/lib/postgresql/15 ]; then
  apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq postgresql-15 >/dev/null
fi
if ! pg_lsclusters -h | grep -q '^15 *main'; then pg_createcluster 15 main >/dev/null; fi
if ! pg_lsclusters -h | grep -q '^15 *main.*online'; then pg_ctlcluster 15 main start; fi
for i in $(seq 1 30); do pg_isready -q -h localhost && break; sleep 1; done
psql_su() { su postgres -c "psql -v ON_ERROR_STOP=1 -q $*"; }
psql_su "-tAc \"SELECT 1 FROM pg_roles WHERE rolname='welnono'\"" | grep -q 1 ||
  psql_su "-c \"CREATE ROLE welnono LOGIN PASSWORD 'welnono'\""
psql_su "-tAc \"SELECT 1 FROM pg_database WHERE datname='$db'\"" | grep -q 1 ||
  psql_su "-c \"CREATE DATABASE $db OWNER welnono\""
export PGPASSWORD=welnono
psql -v ON_ERROR_STOP=1 -q -h localhost -U welnono -d "$db" -c 'DROP SCHEMA public CASCADE; CREATE SCHEMA public;' 2>/dev/null
psql -v ON_ERROR_STOP=1 -q -h localhost -U welnono -d "$db" -f "$here/schema.sql"
psql -v ON_ERROR_STOP=1 -q -h localhost -U welnono -d "$db" -f "$here/seed.sql"
