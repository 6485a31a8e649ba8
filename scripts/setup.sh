#!/usr/bin/env bash
# Installs what CriptografiaID needs on Debian (Mono, unixODBC, the PostgreSQL ODBC driver and
# server), starts PostgreSQL and creates the database "cripid" (role cripid, password cripid)
# from src/CriptografiaID.sql, anew each time. Run as root.
set -euo pipefail
cd "$(dirname "$0")/.."
faltan=()
for p in mono-complete unixodbc odbc-postgresql postgresql; do
    dpkg -s "$p" >/dev/null 2>&1 || faltan+=("$p")
done
if ((${#faltan[@]})); then
    apt-get update -qq
    DEBIAN_FRONTEND=noninteractive apt-get install -y -qq "${faltan[@]}" >/dev/null
fi
read -r version cluster _ < <(pg_lsclusters -h | head -n 1)
pg_ctlcluster "$version" "$cluster" start 2>/dev/null || pg_ctlcluster "$version" "$cluster" status >/dev/null
como_postgres() { su postgres -c "psql -v ON_ERROR_STOP=1 -q $*"; }
como_postgres "-c 'DROP DATABASE IF EXISTS cripid'"
como_postgres "-c 'DROP ROLE IF EXISTS cripid'"
como_postgres "-c \"CREATE ROLE cripid LOGIN PASSWORD 'cripid'\""
como_postgres "-c 'CREATE DATABASE cripid OWNER cripid'"
PGPASSWORD=cripid psql -v ON_ERROR_STOP=1 -q -h localhost -U cripid -d cripid -f src/CriptografiaID.sql
