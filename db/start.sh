#!/usr/bin/env bash
# Starts the local PostgreSQL that stands in for SQL Server (installing the Debian package
# postgresql where it is missing), then makes the database csworkflow afresh and loads
# db/schema.sql into it. The default connection string in CSWORKFLOW_DB reaches it.
set -euo pipefail
cd "$(dirname "$0")"
if ! ls /usr/lib/postgresql/*/bin/postgres >/dev/null 2>&1; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq postgresql >/dev/null
fi
version=$(ls /usr/lib/postgresql | sort -n | tail -n 1)
pg_lsclusters -h | grep -q "^$version main" || pg_createcluster "$version" main >/dev/null
pg_lsclusters -h | grep -q "^$version main .* online" || pg_ctlcluster "$version" main start
as_postgres() { (cd / && su postgres -c "$*"); }
for i in $(seq 30); do as_postgres "psql -qAtc 'select 1'" >/dev/null 2>&1 && break; sleep 1; done
as_postgres "psql -qc \"ALTER USER postgres PASSWORD 'postgres'\""
as_postgres "psql -qc 'DROP DATABASE IF EXISTS csworkflow WITH (FORCE)' 2>/dev/null"
as_postgres "psql -qc 'CREATE DATABASE csworkflow'"
as_postgres "psql -q -v ON_ERROR_STOP=1 -d csworkflow" < schema.sql
echo "database csworkflow ready"
