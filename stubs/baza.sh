#!/bin/sh
# Stand-in for the ERP's database server: starts PostgreSQL when it isn't running and creates role
# and database optima (the program's default connection setting) with stubs/optima.sql, once.
set -e
skrypty=$(dirname "$(readlink -f "$0")")
if ! pg_lsclusters -h | grep -q online; then
  # no cluster runs: a socket lock left by a machine copied while the server ran is stale
  rm -f /var/run/postgresql/.s.PGSQL.*.lock
  pg_ctlcluster "$(pg_lsclusters -h | awk 'NR==1{print $1}')" main start
fi
cd /tmp
if ! su postgres -c "psql -tAc \"SELECT 1 FROM pg_database WHERE datname = 'optima'\"" | grep -q 1; then
  su postgres -c "psql -q -c \"CREATE ROLE optima LOGIN PASSWORD 'optima'\" -c 'CREATE DATABASE optima OWNER optima'"
  su postgres -c "psql -q -v ON_ERROR_STOP=1 -d optima -f -" < "$skrypty/optima.sql"
fi
