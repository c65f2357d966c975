#!/usr/bin/env bash
# Brings up the PostgreSQL that stands in for the MUGSHOT database: starts the server, makes the
# role and database the programs log in with, and loads schema.sql. Running it again does no harm.
# Point unixODBC at the DSN with: export ODBCINI=<this folder>/odbc.ini
set -e
here=$(cd "$(dirname "$0")" && pwd)
read -r version cluster < <(pg_lsclusters -h | awk 'NR == 1 {print $1, $2}')
pg_ctlcluster "$version" "$cluster" start >/dev/null 2>&1 || pg_ctlcluster "$version" "$cluster" status >/dev/null
for i in $(seq 1 30); do pg_isready -q -h localhost && break; sleep 1; done
as_postgres() { su postgres -c "psql -qtA -v ON_ERROR_STOP=1 $*"; }
[ "$(as_postgres "-c \"SELECT 1 FROM pg_roles WHERE rolname = 'PELLETO'\"")" = 1 ] ||
  as_postgres "-c \"CREATE ROLE \\\"PELLETO\\\" LOGIN PASSWORD '<password>'\""
[ "$(as_postgres "-c \"SELECT 1 FROM pg_database WHERE datname = 'mugshot'\"")" = 1 ] ||
  as_postgres "-c \"CREATE DATABASE mugshot OWNER \\\"PELLETO\\\"\""
PGOPTIONS="-c client_min_messages=warning" PGPASSWORD='<password>' psql -qtA -v ON_ERROR_STOP=1 -h localhost -U PELLETO -d mugshot -f "$here/schema.sql" >/dev/null
