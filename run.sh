#!/usr/bin/env bash
# One command for a checkout of this project on a Debian machine with the .NET SDK:
#   ./run.sh test    installs what is missing, builds the three parts and runs every test
#   ./run.sh start   installs what is missing, builds, and serves the example site on
#                    http://127.0.0.1:$BINGMAPS_PORT/WebForm1.aspx (8080 unless set) until Ctrl-C
set -euo pipefail
cd "$(dirname "$0")"
ROOT=$PWD
RUN=$ROOT/.run
PORT=${BINGMAPS_PORT:-8080}
FCGI=${BINGMAPS_FCGI_PORT:-9123}
TLS=${BINGMAPS_TLS_PORT:-8443}
SITE=$ROOT/src/BingMapsExample
export MONO_IOMAP=all ODBCSYSINI=$RUN/odbc BINGMAPS_URL=http://127.0.0.1:$PORT BINGMAPS_TLS_PORT=$TLS

install() {
    local need=() p
    for p in mono-devel mono-fastcgi-server4 nginx-light chromium unixodbc-dev libodbc2 gcc curl openssl; do
        dpkg -s "$p" >/dev/null 2>&1 || need+=("$p")
    done
    if [ ${#need[@]} -gt 0 ]; then
        apt-get update
        DEBIAN_FRONTEND=noninteractive apt-get install -y "${need[@]}"
    fi
    [ -d node_modules/jquery ] || npm ci --ignore-scripts --no-audit --no-fund
}

build() {
    mkdir -p "$RUN/odbc"
    gcc -shared -fPIC -O2 -o "$RUN/odbc/libdbase-stand-in.so" stubs/odbc/dbase.c
    printf '[Microsoft dBase Driver (*.dbf)]\nDescription = dBase stand-in (stubs/odbc)\nDriver = %s\n' "$RUN/odbc/libdbase-stand-in.so" > "$RUN/odbc/odbcinst.ini"
    dotnet build src/BingMapsExample/BingMapsExample.vbproj
    dotnet build tests/TestSite/TestSite.vbproj
    dotnet build tests/BingMaps.Tests/BingMaps.Tests.vbproj
}

# Mono has no VB compiler for the classes it makes from .aspx pages; the pages hold no code, so
# a copy of Mono's settings lets the C# compiler build them.
mono_config() {
    rm -rf "$RUN/etc" && mkdir -p "$RUN/etc" && cp -r /etc/mono "$RUN/etc/"
    sed -i '/<compilation debug="false"/a <compilers><compiler language="vb;vbs;visualbasic;vbscript" extension=".cs" type="Microsoft.CSharp.CSharpCodeProvider, System, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089" /></compilers>' "$RUN/etc/mono/4.5/web.config"
    export MONO_CFG_DIR=$RUN/etc
}

# Serves the site at / and, given "tests", the tests' own pages at /tests.
serve() {
    local apps=/:$SITE/
    [ "${1:-}" = tests ] && apps=$apps,/tests:$ROOT/tests/TestSite/
    mono_config
    [ -f "$RUN/stand-ins.crt" ] || openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=BingMaps stand-ins" \
        -keyout "$RUN/stand-ins.key" -out "$RUN/stand-ins.crt" 2>/dev/null
    sed -e "s|@RUN@|$RUN|g; s|@ROOT@|$ROOT|g; s|@SITE@|$SITE|g; s|@PORT@|$PORT|g; s|@TLS@|$TLS|g; s|@FCGI@|$FCGI|g; s|@USER@|$(id -un)|g" stubs/nginx.conf > "$RUN/nginx.conf"
    fastcgi-mono-server4 /applications="$apps" /socket=tcp:127.0.0.1:$FCGI > "$RUN/fastcgi.log" 2>&1 &
    echo $! > "$RUN/fastcgi.pid"
    nginx -c "$RUN/nginx.conf" -g 'daemon off;' &
    echo $! > "$RUN/nginx.serve.pid"
    local i
    for i in $(seq 1 60); do
        curl -fs -o /dev/null "$BINGMAPS_URL/WebForm1.aspx" && return 0
        sleep 1
    done
    echo "The site did not answer on $BINGMAPS_URL" >&2
    return 1
}

stop() {
    local f
    for f in "$RUN/nginx.serve.pid" "$RUN/fastcgi.pid"; do
        [ -f "$f" ] && kill "$(cat "$f")" 2>/dev/null || true
        rm -f "$f"
    done
}

case "${1:-}" in
    test)
        install; build
        trap stop EXIT
        serve tests
        rm -rf "$RUN/results"
        dotnet test tests/BingMaps.Tests/BingMaps.Tests.vbproj --no-build --logger "trx;LogFileName=results.trx" --results-directory "$RUN/results"
        ;;
    start)
        install; build
        trap stop EXIT
        serve
        echo "Serving $BINGMAPS_URL/WebForm1.aspx (Ctrl-C stops)"
        wait
        ;;
    *)
        echo "usage: ./run.sh test | start" >&2; exit 2 ;;
esac
