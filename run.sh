#!/usr/bin/env bash
# Builds the report page and serves it with what it needs: MariaDB with the schema and the sample
# rows, the reporting API stand-in, fastcgi-mono-server4 under Mono, and nginx in front.
#   ./run.sh start   serves http://127.0.0.1:8080/ until Ctrl-C
#   ./run.sh test    serves it, runs the tests against it, then stops
set -euo pipefail
cd "$(dirname "$0")"
ROOT=$PWD RUN=$PWD/.run
PORT=${PORT:-8080} FASTCGI_PORT=${FASTCGI_PORT:-9000} API_PORT=${API_PORT:-8081}
mkdir -p "$RUN"

build() {
    for project in src/App.vbproj stubs/SignIn/SignIn.vbproj stubs/ReportingApi/ReportingApi.vbproj; do
        dotnet build "$project" -nologo -v quiet
    done
}

start() {
    if ! mysqladmin ping --silent 2>/dev/null; then
        mkdir -p /run/mysqld && chown mysql:mysql /run/mysqld
        mysqld_safe >"$RUN/mysqld.log" 2>&1 &
        for _ in $(seq 60); do mysqladmin ping --silent 2>/dev/null && break; sleep 1; done
    fi
    mysql -e "DROP DATABASE IF EXISTS reporting; CREATE DATABASE reporting;
        CREATE USER IF NOT EXISTS 'reporting'@'127.0.0.1' IDENTIFIED BY 'reporting';
        GRANT ALL ON reporting.* TO 'reporting'@'127.0.0.1';"
    mysql reporting <src/App_Data/schema.sql
    mysql reporting <stubs/sample-data.sql
    mysql reporting -e "UPDATE SystemSettings SET SiteBaseURL = 'http://127.0.0.1:$PORT'"

    # The reporting API takes the key that the system settings hold now.
    mono stubs/ReportingApi/bin/Debug/net48/ReportingApi.exe "http://127.0.0.1:$API_PORT/" \
        "$(mysql -N reporting -e 'SELECT ReportingAPIKey FROM SystemSettings')" stubs/ReportingApi/reports.json >"$RUN/api.log" 2>&1 &
    echo $! >"$RUN/api.pid"
    fastcgi-mono-server4 /applications=/:"$ROOT/src" /socket=tcp:127.0.0.1:"$FASTCGI_PORT" >"$RUN/fastcgi.log" 2>&1 &
    echo $! >"$RUN/fastcgi.pid"
    sed -e "s|@RUN@|$RUN|g; s|@SITE@|$ROOT/src|g; s|@PORT@|$PORT|g; s|@FASTCGI_PORT@|$FASTCGI_PORT|g; s|@API_PORT@|$API_PORT|g" \
        nginx.conf >"$RUN/nginx.conf"
    nginx -c "$RUN/nginx.conf" &
    echo $! >"$RUN/nginx-main.pid"
    for _ in $(seq 60); do
        curl -sf -o /dev/null "http://127.0.0.1:$PORT/logon.aspx" && return
        sleep 1
    done
    echo "the site did not start; see $RUN" >&2
    return 1
}

stop() {
    for name in nginx-main fastcgi api; do
        [ -f "$RUN/$name.pid" ] && kill "$(cat "$RUN/$name.pid")" 2>/dev/null || true
    done
}

case "${1:-}" in
    start)
        build
        trap stop EXIT
        start
        echo "Serving http://127.0.0.1:$PORT/admin/reporting/datareport.aspx?ReportID=6 (sign in as alice); Ctrl-C stops."
        wait
        ;;
    test)
        build
        trap stop EXIT
        start
        SITE_URL="http://127.0.0.1:$PORT" REQUEST_LOG="$RUN/nginx-access.log" dotnet test tests/ReportPage.Tests.vbproj -nologo
        ;;
    *)
        echo "usage: $0 start|test" >&2
        exit 2
        ;;
esac
