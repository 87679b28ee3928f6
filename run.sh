#!/usr/bin/env bash
# The events back end: ./run.sh test | start | stop
#   test   installs what is missing, builds, starts PostgreSQL, the SQL Server stand-in and the site,
#          runs the tests and stops all that it started
#   start  installs and builds when needed, starts PostgreSQL, the SQL Server stand-in,
#          mono-fastcgi-server4 and nginx on 127.0.0.1:$EVENTS_PORT (default 8080)
#   stop   stops them
# The stand-in listens on 127.0.0.1:14330, the port that src/web.config and tests/App.config name.
set -euo pipefail
cd "$(dirname "$0")"
ROOT=$PWD
RUN=${EVENTS_RUN:-/tmp/garrolix-events}
HTTP_PORT=${EVENTS_PORT:-8080}
SQL_PORT=14330
PG_PORT=${EVENTS_PG_PORT:-15432}
FCGI_PORT=${EVENTS_FCGI_PORT:-9000}
PG=/usr/lib/postgresql/15/bin
export MONO_IOMAP=all DOTNET_CLI_TELEMETRY_OPTOUT=1 DOTNET_NOLOGO=1

install() {
    local missing=""
    command -v mono >/dev/null || missing="mono-devel"
    command -v fastcgi-mono-server4 >/dev/null || missing="$missing mono-fastcgi-server4"
    command -v nginx >/dev/null || missing="$missing nginx-light"
    [ -x $PG/initdb ] || missing="$missing postgresql-15"
    [ -f /usr/lib/mono/4.5/System.ServiceModel.Web.dll ] || missing="$missing libmono-system-servicemodel-web4.0-cil"
    if [ -n "$missing" ]; then
        apt-get update -qq
        DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $missing libmono-system-servicemodel4.0a-cil libmono-system-web4.0-cil >/dev/null
    fi
}

build() {
    dotnet build -nologo -v q stubs/SqlServer -c Release
    dotnet build -nologo -v q tests
    dotnet build -nologo -v q stubs/MonoWebHttp   # into src/bin: the site's fix for Mono's WCF webHttp
}

wait_port() {
    for _ in $(seq 1 120); do (echo >/dev/tcp/127.0.0.1/$1) 2>/dev/null && return 0; sleep 0.5; done
    echo "nothing answers on port $1: see $RUN/*.log" >&2; return 1
}

start() {
    mkdir -p $RUN && chown postgres $RUN
    [ -d $RUN/pg ] || su postgres -c "$PG/initdb -D $RUN/pg -A trust -U postgres" >/dev/null
    su postgres -c "$PG/pg_ctl -D $RUN/pg -o '-h 127.0.0.1 -p $PG_PORT -k $RUN' -l $RUN/pg.log -w start" >/dev/null
    dotnet stubs/SqlServer/bin/Release/net10.0/SqlServer.dll $SQL_PORT "Host=127.0.0.1;Port=$PG_PORT;Username=postgres" db/schema.sql >$RUN/sqlserver.log 2>&1 &
    echo $! >$RUN/sqlserver.pid
    wait_port $SQL_PORT
    (cd src && exec fastcgi-mono-server4 /applications=/:$ROOT/src /socket=tcp:127.0.0.1:$FCGI_PORT >$RUN/fastcgi.log 2>&1) &
    echo $! >$RUN/fastcgi.pid
    cat >$RUN/nginx.conf <<CONF
user root;
worker_processes 1;
pid $RUN/nginx.pid;
error_log $RUN/nginx.log;
events {}
http {
    access_log off;
    client_max_body_size 50m;
    client_body_temp_path $RUN/nginx-body;
    server {
        listen 127.0.0.1:$HTTP_PORT;
        root $ROOT/src;
        location / {
            fastcgi_pass 127.0.0.1:$FCGI_PORT;
            include /etc/nginx/fastcgi_params;
            fastcgi_param PATH_INFO "";
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
        }
    }
}
CONF
    nginx -c $RUN/nginx.conf
    wait_port $FCGI_PORT
    wait_port $HTTP_PORT
    echo "events back end on http://127.0.0.1:$HTTP_PORT/"
}

stop() {
    [ -f $RUN/nginx.pid ] && nginx -c $RUN/nginx.conf -s stop 2>/dev/null || true
    for p in fastcgi sqlserver; do
        [ -f $RUN/$p.pid ] && { pkill -P "$(cat $RUN/$p.pid)" 2>/dev/null; kill "$(cat $RUN/$p.pid)" 2>/dev/null; rm -f $RUN/$p.pid; } || true
    done
    [ -f $RUN/pg/postmaster.pid ] && su postgres -c "$PG/pg_ctl -D $RUN/pg -m fast -w stop" >/dev/null || true
}

case "${1:-}" in
    test)
        install; build; stop; trap stop EXIT; start
        nuget=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
        mono "$nuget/xunit.runner.console/2.9.3/tools/net462/xunit.console.exe" tests/bin/Debug/net48/GARROLIXEvents.Tests.dll ;;
    start) install; build; start ;;
    stop) stop ;;
    *) echo "usage: $0 test|start|stop" >&2; exit 2 ;;
esac
