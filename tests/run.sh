#!/usr/bin/env bash
# Starts a PostgreSQL cluster of its own (own data and socket folders, own port, run as user
# postgres), loads the stand-in schema, builds the library, runs the tests and stops the cluster.
set -euo pipefail
cd "$(dirname "$0")/.."
pgbin=$(ls -d /usr/lib/postgresql/*/bin | sort -V | tail -n 1)
port=${VISUALFARM_PGPORT:-54329}
work=$(mktemp -d /tmp/visualfarm-pg.XXXXXX)
mkdir "$work/sock"
as_postgres() { if [ "$(id -u)" = 0 ]; then runuser -u postgres -- "$@"; else "$@"; fi; }
[ "$(id -u)" = 0 ] && chown -R postgres "$work"
as_postgres "$pgbin/initdb" -D "$work/data" -A trust -U postgres >/dev/null
stop() { as_postgres "$pgbin/pg_ctl" -D "$work/data" -m fast stop >/dev/null || true; rm -rf "$work"; }
trap stop EXIT
as_postgres "$pgbin/pg_ctl" -D "$work/data" -l "$work/log" -w \
    -o "-p $port -k $work/sock -c listen_addresses=''" start >/dev/null
"$pgbin/createdb" -h "$work/sock" -p "$port" -U postgres visualfarm
"$pgbin/psql" -h "$work/sock" -p "$port" -U postgres -d visualfarm -q -v ON_ERROR_STOP=1 \
    -f stubs/SqlClient/VisualFarm.pg.sql
dotnet build src/VisualFarm.vbproj
VISUALFARM_TEST_DB="Host=$work/sock;Port=$port;Database=visualfarm;Username=postgres" \
    dotnet test tests/VisualFarm.Tests.vbproj
