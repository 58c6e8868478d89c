#!/usr/bin/env bash
# Creates the local PostgreSQL database that stands in for the Oracle one (role and database
# "sysatro", extension orafce, search_path with orafce's Oracle functions ahead of PostgreSQL's own,
# so that TO_DATE keeps the time of day) and loads schema.sql, keys.sql, functions.sql and functions/*.sql.
# Run as root or as a user that may `su postgres`. Drops and recreates the database.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
db=${SYSATRO_DB:-sysatro}
as_pg() { if [ "$(id -un)" = postgres ]; then "$@"; else su postgres -c "$(printf '%q ' "$@")"; fi; }
as_pg psql -v ON_ERROR_STOP=1 -q -d postgres <<SQL
SELECT 'CREATE ROLE sysatro LOGIN PASSWORD ''sysatro'' SUPERUSER' WHERE NOT EXISTS (SELECT 1 FROM pg_roles WHERE rolname = 'sysatro')\gexec
DROP DATABASE IF EXISTS $db;
CREATE DATABASE $db OWNER sysatro;
ALTER DATABASE $db SET search_path = "\$user", public, oracle, pg_catalog;
SQL
export PGPASSWORD=sysatro
psql -v ON_ERROR_STOP=1 -q -h 127.0.0.1 -U sysatro -d "$db" -c "CREATE EXTENSION IF NOT EXISTS orafce"
psql -v ON_ERROR_STOP=1 -q -h 127.0.0.1 -U sysatro -d "$db" -f "$here/schema.sql"
psql -v ON_ERROR_STOP=1 -q -h 127.0.0.1 -U sysatro -d "$db" -f "$here/keys.sql"
psql -v ON_ERROR_STOP=1 -q -h 127.0.0.1 -U sysatro -d "$db" -f "$here/functions.sql"
# One file per further database function, procedure or view (with its overloads); functions.sql
# goes first, as the serial-number generators here call its NEXT_SERIAL.
for f in "$here"/functions/*.sql; do
  [ -e "$f" ] && psql -v ON_ERROR_STOP=1 -q -h 127.0.0.1 -U sysatro -d "$db" -f "$f"
done
echo "database $db ready"
