#!/usr/bin/env bash
# Builds the program and runs its tests on a fresh machine: installs Mono, Xvfb and PostgreSQL
# when missing, starts PostgreSQL on 127.0.0.1:5432, prepares the test login, then runs
# dotnet test under a virtual display.
set -euo pipefail
cd "$(dirname "$0")/.."

need=()
command -v mono >/dev/null || need+=(mono-complete)
command -v xvfb-run >/dev/null || need+=(xvfb)
command -v pg_ctlcluster >/dev/null || need+=(postgresql)
if [ ${#need[@]} -gt 0 ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq "${need[@]}" >/dev/null
fi

ver=$(ls /etc/postgresql | sort -n | tail -n 1)
pg_ctlcluster "$ver" main status >/dev/null || pg_ctlcluster "$ver" main start
su postgres -c "psql -q -v ON_ERROR_STOP=1" <<'SQL'
SELECT 'CREATE ROLE dormetest LOGIN SUPERUSER' WHERE NOT EXISTS (SELECT FROM pg_roles WHERE rolname = 'dormetest')
\gexec
ALTER ROLE dormetest PASSWORD 'dormetest';
SQL

xvfb-run -a dotnet test tests
