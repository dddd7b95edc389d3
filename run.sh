#!/bin/bash
# Starts or stops the program on this machine, all on loopback:
#   ./run.sh start   builds if needed, starts the SQL Server stand-in, fastcgi-mono-server4 and nginx, prints the URL
#   ./run.sh db      starts the SQL Server stand-in alone
#   ./run.sh stop    stops what start started
# Settings (environment): WEB_PORT (8080), FCGI_PORT (9000), RUN_DIR (./run: database file, logs, pids).
# The stand-in's port is the one that the connection string MelretroRADIUS in RalveRen/src/web.config names.
set -e
cd "$(dirname "$0")"
TOP=$PWD
WEB_PORT=${WEB_PORT:-8080}
FCGI_PORT=${FCGI_PORT:-9000}
RUN_DIR=${RUN_DIR:-$TOP/run}
DB_PORT=$(sed -n 's/.*server=127\.0\.0\.1,\([0-9]*\).*/\1/p' RalveRen/src/web.config)
SQLSERVER=stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll

wait_port() { # port seconds
    i=0
    until (exec 3<>/dev/tcp/127.0.0.1/$1) 2>/dev/null; do
        i=$((i+1)); [ $i -gt $(($2*10)) ] && { echo "nothing answers on port $1" >&2; exit 1; }
        sleep 0.1
    done
}

start_db() {
    mkdir -p "$RUN_DIR"
    if ! (exec 3<>/dev/tcp/127.0.0.1/$DB_PORT) 2>/dev/null; then
        nohup dotnet $SQLSERVER --port $DB_PORT --db "$RUN_DIR/radius.db" --schema RalveRen/db/schema.sql > "$RUN_DIR/sqlserver.log" 2>&1 &
        echo $! > "$RUN_DIR/sqlserver.pid"
        wait_port $DB_PORT 30
    fi
}

case "$1" in
db)
    [ -f $SQLSERVER ] || dotnet build RalveRen.sln
    start_db ;;
start)
    [ -f $SQLSERVER ] && [ -f RalveRen/src/bin/RalveRen.dll ] && [ -f RalveRen/src/bin/App.dll ] || dotnet build RalveRen.sln
    start_db
    mkdir -p "$RUN_DIR/tmp"
    nohup fastcgi-mono-server4 /applications=/:$TOP/RalveRen/src /socket=tcp:127.0.0.1:$FCGI_PORT > "$RUN_DIR/fastcgi.log" 2>&1 &
    echo $! > "$RUN_DIR/fastcgi.pid"
    sed -e "s#@RUN@#$RUN_DIR#g" -e "s#@WEB_PORT@#$WEB_PORT#g" -e "s#@FCGI_PORT@#$FCGI_PORT#g" -e "s#@ROOT@#$TOP/RalveRen/src#g" nginx.conf > "$RUN_DIR/nginx.conf"
    nginx -c "$RUN_DIR/nginx.conf" -p "$RUN_DIR"
    wait_port $FCGI_PORT 30
    wait_port $WEB_PORT 10
    echo "http://127.0.0.1:$WEB_PORT/login.aspx" ;;
stop)
    [ -f "$RUN_DIR/nginx.pid" ] && nginx -c "$RUN_DIR/nginx.conf" -p "$RUN_DIR" -s stop || true
    for p in fastcgi sqlserver; do
        [ -f "$RUN_DIR/$p.pid" ] && kill "$(cat "$RUN_DIR/$p.pid")" 2>/dev/null || true
        rm -f "$RUN_DIR/$p.pid"
    done ;;
*)
    echo "usage: $0 start|db|stop" >&2; exit 2 ;;
esac
