#!/usr/bin/env bash
# ./run.sh        builds the site and serves it on http://127.0.0.1:8080/ until stopped (Ctrl-C)
# ./run.sh test   builds and runs the tests
# Both first start PostgreSQL, load src/App_Data/schema.sql into its database anm, and start the
# SQL Server stand-in stubs/TdsServer on 127.0.0.1:1433, where web.config's connection string points.
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all DOTNET_CLI_TELEMETRY_OPTOUT=1 DOTNET_NOLOGO=1
trap 'kill $(jobs -p) 2>/dev/null || true' EXIT

pg_ctlcluster 15 main status >/dev/null || pg_ctlcluster 15 main start
as_postgres() { runuser -u postgres -- psql -qtAc "$1"; }
[ "$(as_postgres "SELECT 1 FROM pg_roles WHERE rolname = 'anm'")" = 1 ] || as_postgres "CREATE ROLE anm LOGIN PASSWORD 'anm'"
[ "$(as_postgres "SELECT 1 FROM pg_database WHERE datname = 'anm'")" = 1 ] || as_postgres "CREATE DATABASE anm OWNER anm"
sql() { PGPASSWORD=anm PGOPTIONS='-c client_min_messages=warning' psql -h 127.0.0.1 -U anm -d anm -qX -v ON_ERROR_STOP=1 -f "$1"; }
sql src/App_Data/schema.sql

dotnet build stubs/TdsServer -v q -o stubs/TdsServer/bin/run
dotnet stubs/TdsServer/bin/run/TdsServer.dll 1433 &
until (exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null; do sleep 0.5; done

if [ "${1:-}" = test ]; then
  sql tests/data.sql
  dotnet test tests
else
  dotnet build src -v q
  fastcgi-mono-server4 /applications=/:"$PWD/src/" /socket=tcp:127.0.0.1:9000 &
  nginx -p "$PWD/" -c nginx.conf -e stderr -g 'daemon off;' &
  echo "Serving http://127.0.0.1:8080/logout.aspx (Ctrl-C stops)"
  wait
fi
