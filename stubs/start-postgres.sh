#!/usr/bin/env bash
# Starts the PostgreSQL server that stands in for SQL Server, makes the role and database of the
# connection string Data Source=localhost,5432;Initial Catalog=evlavel;User ID=evlavel;Password=evlavel
# when they are missing, and loads EvlavelData/Schema.sql. Run as root.
set -e
cd "$(dirname "$0")/.."
service postgresql start
runuser -u postgres -- psql -q -v ON_ERROR_STOP=1 <<'SQL'
SELECT 'CREATE ROLE evlavel LOGIN PASSWORD ''evlavel''' WHERE NOT EXISTS (SELECT FROM pg_roles WHERE rolname = 'evlavel')\gexec
SELECT 'CREATE DATABASE evlavel OWNER evlavel' WHERE NOT EXISTS (SELECT FROM pg_database WHERE datname = 'evlavel')\gexec
SQL
PGPASSWORD=evlavel PGOPTIONS=--client-min-messages=warning psql -q -v ON_ERROR_STOP=1 -h localhost -U evlavel -d evlavel -f EvlavelData/Schema.sql
