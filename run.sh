#!/bin/bash
# Builds and runs UIGBAWeb on this machine: PostgreSQL (Debian's cluster 15/main), the SQL Server
# stand-in in stubs/SqlServer, mono-fastcgi-server4 and nginx, all on 127.0.0.1.
#   ./run.sh start   build, start, print the address
#   ./run.sh test    start, run the tests, stop again
#   ./run.sh stop    stop what start started
# Settings: PORT (web, 8080), FCGI_PORT (9000), TDS_PORT (14330; src/Web.config names it too).
set -e
ROOT=$(cd "$(dirname "$0")" && pwd)
RUN=$ROOT/.run
export PORT=${PORT:-8080} FCGI_PORT=${FCGI_PORT:-9000} TDS_PORT=${TDS_PORT:-14330}

psql_as_postgres() { runuser -u postgres -- psql -X -q -v ON_ERROR_STOP=1 "$@"; }

create_db() {  # database, SQL file that creates and fills it
    if [ -z "$(psql_as_postgres -tAc "SELECT 1 FROM pg_database WHERE datname = '$1'")" ]; then
        runuser -u postgres -- createdb -O uigba "$1"
        PGPASSWORD=uigba psql -X -q -v ON_ERROR_STOP=1 -h 127.0.0.1 -U uigba -d "$1" -f "$2"
    fi
}

start_bg() {  # name, command...: runs the command in the background, its pid in .run/name.pid
    local name=$1; shift
    nohup "$@" > "$RUN/$name.log" 2>&1 &
    echo $! > "$RUN/$name.pid"
}

start() {
    mkdir -p "$RUN"
    if ! pg_lsclusters -h 15 main | grep -q online; then
        pg_ctlcluster 15 main start
        touch "$RUN/pg.started"
    fi
    psql_as_postgres -c "DO \$\$ BEGIN CREATE ROLE uigba LOGIN PASSWORD 'uigba'; EXCEPTION WHEN duplicate_object THEN NULL; END \$\$"
    create_db uigba "$ROOT/db/schema.sql"
    create_db gba "$ROOT/stubs/SqlServer/central.sql"

    dotnet build "$ROOT/src" -nologo -v q
    dotnet build "$ROOT/stubs/SqlServer" -nologo -v q -c Release -o "$RUN/tds"
    sed -e "s|@ROOT@|$ROOT|g; s|@RUN@|$RUN|g; s|@PORT@|$PORT|g; s|@FCGI_PORT@|$FCGI_PORT|g" \
        "$ROOT/deploy/nginx.conf" > "$RUN/nginx.conf"

    start_bg tds dotnet "$RUN/tds/SqlServerStandIn.dll"
    start_bg fcgi fastcgi-mono-server4 --applications=/:"$ROOT/src" --socket=tcp:127.0.0.1:$FCGI_PORT
    nginx -c "$RUN/nginx.conf"
    # The first request compiles the pages; wait until one is served.
    for i in $(seq 120); do
        curl -sf -o /dev/null "http://127.0.0.1:$PORT/cpi_FrmSearchExportVisa.aspx" && break
        sleep 1
    done
    echo "UIGBAWeb: http://127.0.0.1:$PORT/FrmImportBudget.aspx"
}

stop() {
    for name in nginx fcgi tds; do
        [ -f "$RUN/$name.pid" ] && kill "$(cat "$RUN/$name.pid")" 2>/dev/null || true
        rm -f "$RUN/$name.pid"
    done
    if [ -f "$RUN/pg.started" ]; then
        pg_ctlcluster 15 main stop
        rm -f "$RUN/pg.started"
    fi
}

case "$1" in
    start) start ;;
    stop) stop ;;
    test)
        trap stop EXIT
        start
        dotnet test "$ROOT/tests" -nologo ;;
    *) echo "usage: $0 start|test|stop"; exit 2 ;;
esac
