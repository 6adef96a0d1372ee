#!/bin/bash
# Starts the machine's PostgreSQL and prepares the company database "firma" (owner jk, password jk)
# with the ERP host stand-in's schema and standard rows (stubs/CDN/cdn.sql). Run as root; an
# existing "firma" is made anew.
set -e
cd "$(dirname "$0")"
pg_ctlcluster 15 main start 2>/dev/null || pg_ctlcluster 15 main status >/dev/null
PGOPTIONS=--client-min-messages=warning su postgres -c "psql -q -v ON_ERROR_STOP=1" <<'SQL'
SELECT 'CREATE ROLE jk LOGIN PASSWORD ''jk''' WHERE NOT EXISTS (SELECT FROM pg_roles WHERE rolname = 'jk')\gexec
DROP DATABASE IF EXISTS firma;
CREATE DATABASE firma OWNER jk ENCODING 'UTF8' TEMPLATE template0;
SQL
PGPASSWORD=jk psql -q -v ON_ERROR_STOP=1 -h localhost -U jk -d firma -f stubs/CDN/cdn.sql
