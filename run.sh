#!/usr/bin/env bash
# ./run.sh test     builds the library and runs all tests
# ./run.sh example  builds and runs the example program
# Installs what is missing, starts PostgreSQL, makes the role, a fresh database with src/schema.sql
# and an ODBC DSN (in obj/odbc.ini), then runs under xvfb-run (Application.DoEvents needs a display).
set -euo pipefail
cd "$(dirname "$0")"
missing=""
for p in mono-complete unixodbc odbc-postgresql postgresql xvfb; do
  dpkg -s "$p" >/dev/null 2>&1 || missing="$missing $p"
done
if [ -n "$missing" ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $missing
fi
pg_ctlcluster 15 main start 2>/dev/null || true
pg() { su postgres -c "psql -q -v ON_ERROR_STOP=1 $*"; }
pg "-tc \"SELECT 1 FROM pg_roles WHERE rolname = 'dbsa'\"" | grep -q 1 ||
  pg "-c \"CREATE ROLE dbsa LOGIN PASSWORD 'dbsa'\""
pg "-c 'DROP DATABASE IF EXISTS dbservices'"
pg "-c 'CREATE DATABASE dbservices OWNER dbsa'"
PGPASSWORD=dbsa psql -q -v ON_ERROR_STOP=1 -h localhost -U dbsa -d dbservices -f src/schema.sql
mkdir -p obj
printf '[dbservices]\nDriver=PostgreSQL Unicode\nServername=localhost\nPort=5432\nDatabase=dbservices\n' > obj/odbc.ini
export ODBCINI="$PWD/obj/odbc.ini" DBSERVICES_DSN=dbservices DBSERVICES_USER=dbsa DBSERVICES_PASSWORD=dbsa
case "${1:-test}" in
  test) xvfb-run -a dotnet test tests/DbServicesAdo.Tests.vbproj ;;
  example) dotnet build -v q example/Example.vbproj && xvfb-run -a mono example/bin/Debug/net48/Example.exe ;;
  *) echo "usage: $0 test|example" >&2; exit 2 ;;
esac
