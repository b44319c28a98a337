#!/usr/bin/env bash
# Starts or stops the SQL Server stand-in (stubs/SqlServerStandIn) and the PostgreSQL server it
# hands the SQL to: bash stubs/sqlserver.sh start|stop
# Settings: SQLSTANDIN_PORT (14330), PGPORT (55432), STANDIN_DIR (/tmp/belnovik-sqlserver).
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
dir=${STANDIN_DIR:-/tmp/belnovik-sqlserver}
export SQLSTANDIN_PORT=${SQLSTANDIN_PORT:-14330} PGPORT=${PGPORT:-55432}
export SQLSTANDIN_POSTGRES="Host=localhost;Port=$PGPORT;Username=postgres"
pgbin=$(ls -d /usr/lib/postgresql/*/bin | sort -V | tail -n 1)
# PostgreSQL will not run as root.
as_postgres() { if [ "$(id -u)" = 0 ]; then runuser -u postgres -- "$@"; else "$@"; fi; }

case "${1:-start}" in
start)
    mkdir -p "$dir"
    if [ "$(id -u)" = 0 ]; then chown postgres "$dir"; fi
    [ -f "$dir/pg/PG_VERSION" ] || as_postgres "$pgbin/initdb" -D "$dir/pg" -A trust -U postgres >/dev/null
    as_postgres "$pgbin/pg_ctl" -D "$dir/pg" status >/dev/null ||
        as_postgres "$pgbin/pg_ctl" -D "$dir/pg" -w -l "$dir/pg/log" \
            -o "-p $PGPORT -k $dir -c listen_addresses=localhost" start >/dev/null
    dotnet build "$here/SqlServerStandIn" -nologo -v q >/dev/null
    nohup dotnet "$here/SqlServerStandIn/bin/Debug/net10.0/SqlServerStandIn.dll" >"$dir/standin.log" 2>&1 &
    echo $! >"$dir/standin.pid"
    for _ in $(seq 100); do
        (exec 3<>"/dev/tcp/127.0.0.1/$SQLSTANDIN_PORT") 2>/dev/null && exit 0
        sleep 0.2
    done
    cat "$dir/standin.log" >&2
    exit 1
    ;;
stop)
    if [ -f "$dir/standin.pid" ]; then kill "$(cat "$dir/standin.pid")" 2>/dev/null || true; rm -f "$dir/standin.pid"; fi
    if [ -d "$dir/pg" ]; then as_postgres "$pgbin/pg_ctl" -D "$dir/pg" -m fast stop >/dev/null || true; fi
    ;;
esac
