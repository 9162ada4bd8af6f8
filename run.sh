#!/usr/bin/env bash
# ./run.sh start: installs what is missing, builds, creates the database when it is missing, and serves the site
#                 on http://127.0.0.1:$PORT (8080 when not set) until stopped.
# ./run.sh test:  the same, then runs the tests against the running site, and stops it.
set -euo pipefail
cd "$(dirname "$0")"
PORT=${PORT:-8080}
FASTCGI_PORT=$((PORT + 1))
export SITE_URL="http://127.0.0.1:$PORT"

install() {
    local packages="mono-devel mono-fastcgi-server4 libmono-sqlite4.0-cil libmono-system-web4.0-cil nginx-light libjs-jquery libjs-jquery-ui sqlite3 curl"
    local missing="" p
    for p in $packages; do dpkg -s "$p" >/dev/null 2>&1 || missing="$missing $p"; done
    if [ -n "$missing" ]; then
        apt-get update && DEBIAN_FRONTEND=noninteractive apt-get install -y $missing
    fi
}

build() {
    dotnet build src/App.vbproj -nologo -v q
    [ -f src/App_Data/cas.db ] || sqlite3 src/App_Data/cas.db < src/App_Data/schema.sql
}

start_site() {
    mkdir -p .run/tmp
    sed -e "s/@PORT@/$PORT/" -e "s/@FASTCGI_PORT@/$FASTCGI_PORT/" -e "s#@SITE@#$PWD/src#" nginx.conf > .run/nginx.conf
    PATH="$PWD/stubs:$PATH" fastcgi-mono-server4 /applications=/:"$PWD/src" /socket=tcp:127.0.0.1:$FASTCGI_PORT > .run/fastcgi.log 2>&1 &
    local fastcgi=$!
    nginx -p "$PWD/.run" -c "$PWD/.run/nginx.conf" &
    local web=$!
    trap "kill $fastcgi $web 2>/dev/null; wait" EXIT
    trap "exit 130" INT TERM
    echo "The site: $SITE_URL/Insurance/DiagnoLinker.aspx?Page=FirstReview"
}

install
build
case "${1:-start}" in
    start)
        start_site
        wait ;;
    test)
        start_site
        for i in $(seq 1 60); do curl -sf -o /dev/null "$SITE_URL/Login.aspx" && break; sleep 1; done
        dotnet test tests/App.Tests.vbproj ;;
    *)
        echo "usage: ./run.sh [start|test]"; exit 2 ;;
esac
