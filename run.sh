#!/bin/bash
# run.sh start | test | stop
#   start: builds the site, loads the sample database into PostgreSQL and serves the page through
#          mono-fastcgi-server4 behind nginx on 127.0.0.1:$PORT (default 8080)
#   test:  start, run the tests in tests/, stop
set -e
cd "$(dirname "$0")"
ROOT=$PWD
PORT=${PORT:-8080}
FCGI_PORT=${FCGI_PORT:-9123}
RUN=$ROOT/.run/$PORT
export MONO_IOMAP=all

stop() {
    [ -f "$RUN/nginx.pid" ] && kill "$(cat "$RUN/nginx.pid")" 2>/dev/null || true
    [ -f "$RUN/fcgi.pid" ] && kill "$(cat "$RUN/fcgi.pid")" 2>/dev/null || true
    rm -f "$RUN/nginx.pid" "$RUN/fcgi.pid"
}

database() {
    pg_ctlcluster 15 main start > /dev/null 2>&1 || true
    su postgres -c "psql -tAc \"SELECT 1 FROM pg_roles WHERE rolname='lab'\"" | grep -q 1 ||
        su postgres -c "psql -qc \"CREATE ROLE lab LOGIN PASSWORD 'lab'\""
    su postgres -c "psql -tAc \"SELECT 1 FROM pg_database WHERE datname='labresult'\"" | grep -q 1 ||
        su postgres -c "psql -qc 'CREATE DATABASE labresult OWNER lab'"
    PGPASSWORD=lab psql -q -h 127.0.0.1 -U lab -d labresult -v ON_ERROR_STOP=1 \
        -f db/schema.sql -f db/sample.sql
    PGPASSWORD=lab psql -q -h 127.0.0.1 -U lab -d labresult \
        -c "UPDATE hospital SET multistaticip = 'http://127.0.0.1:$PORT'" > /dev/null
}

start() {
    stop
    dotnet build src/App.vbproj -v q -nologo
    database
    mkdir -p "$RUN/tmp" src/Documents/Temp
    cat > "$RUN/nginx.conf" <<CONF
daemon off;
pid $RUN/nginx.pid;
error_log $RUN/nginx-error.log;
events {}
http {
    access_log off;
    client_body_temp_path $RUN/tmp;
    fastcgi_temp_path $RUN/tmp;
    proxy_temp_path $RUN/tmp;
    uwsgi_temp_path $RUN/tmp;
    scgi_temp_path $RUN/tmp;
    server {
        listen 127.0.0.1:$PORT;
        root $ROOT/src;
        location / {
            include /etc/nginx/fastcgi_params;
            fastcgi_param PATH_INFO "";
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_pass 127.0.0.1:$FCGI_PORT;
        }
        location /Labresult/ {
            rewrite ^/Labresult/(.*)$ /LabResult/\$1 last;
        }
    }
}
CONF
    (cd src && exec setsid fastcgi-mono-server4 /applications=/:"$ROOT/src" /socket=tcp:127.0.0.1:$FCGI_PORT \
        > "$RUN/fcgi.log" 2>&1 & echo $! > "$RUN/fcgi.pid")
    setsid nginx -c "$RUN/nginx.conf" > "$RUN/nginx.log" 2>&1 &
    for i in $(seq 1 60); do
        curl -sf -o /dev/null "http://127.0.0.1:$PORT/LabResult/ResultPrintPreview.aspx?Page=Index&FromDate=2026-01-01&ToDate=2026-01-01&HoCode=H1&usercode=U1" && break
        sleep 1
    done
    echo "http://127.0.0.1:$PORT/LabResult/ResultPrintPreview.aspx?BmcSlno=1001&HoCode=H1&usercode=U1"
}

case "$1" in
    start) start ;;
    stop) stop ;;
    test)
        start
        trap stop EXIT
        LABRESULT_URL="http://127.0.0.1:$PORT" dotnet test tests/Tests.vbproj -nologo
        ;;
    *) echo "usage: $0 start|test|stop"; exit 2 ;;
esac
