#!/usr/bin/env bash
# Starts the PostgreSQL server that stands in for SQL Server (see OleDb.vb) on 127.0.0.1:5432, with
# the login cgpro (password cgpro, may create databases) and SQL Server's catalog
# (sqlserver-catalog.sql) in template1, so that every database created afterwards has it.
# Run as root: bash stubs/OleDb/postgres.sh
set -euo pipefail
cd "$(dirname "$0")"
if ! command -v pg_ctlcluster >/dev/null; then
    apt-get update -qq && apt-get install -y -qq postgresql >/dev/null
fi
version=$(ls /usr/lib/postgresql | sort -n | tail -1)
pg_lsclusters -h | grep -q "^$version main " || pg_createcluster "$version" main >/dev/null
pg_ctlcluster "$version" main status >/dev/null || pg_ctlcluster "$version" main start
psql() { runuser -u postgres -- env PGOPTIONS="-c client_min_messages=warning" psql -p 5432 -v ON_ERROR_STOP=1 -q "$@"; }
psql -c "do \$\$ begin if not exists (select from pg_roles where rolname = 'cgpro') then create role cgpro login createdb; end if; end \$\$;"
psql -c "alter role cgpro password 'cgpro'"
psql -d template1 -f - < sqlserver-catalog.sql
