#!/usr/bin/env bash
# Runs the command given with what SentAjustes needs here, and stops what it started:
# PostgreSQL with a new, empty database "ajustes", the SQL Server stand-in of stubs/ on
# 127.0.0.1:14330, and Xvfb for MsgBox.
set -u
cd "$(dirname "$0")"
version=$(ls /usr/lib/postgresql | sort -n | tail -1)
if ! pg_ctlcluster "$version" main status >/dev/null 2>&1; then
  pg_ctlcluster "$version" main start || exit 1
  trap 'pg_ctlcluster "$version" main stop' EXIT
fi
su postgres -c "psql -q -v ON_ERROR_STOP=1" <<'SQL' || exit 1
DROP DATABASE IF EXISTS ajustes WITH (FORCE);
DO $$ BEGIN IF NOT EXISTS (SELECT FROM pg_roles WHERE rolname = 'ajustes') THEN
  CREATE ROLE ajustes LOGIN PASSWORD 'ajustes'; END IF; END $$;
CREATE DATABASE ajustes OWNER ajustes;
SQL
dotnet build stubs -nologo -v q >/dev/null || exit 1
dotnet stubs/bin/Debug/net10.0/SqlServerStandIn.dll 14330 "Host=127.0.0.1;Username=ajustes;Password=ajustes" &
standin=$!
Xvfb :99 >/dev/null 2>&1 &
xvfb=$!
export DISPLAY=:99
until (echo >/dev/tcp/127.0.0.1/14330) 2>/dev/null; do sleep 0.2; done
"$@"
status=$?
kill $standin $xvfb
exit $status
