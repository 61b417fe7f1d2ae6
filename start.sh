#!/bin/bash
# Starts JK_API_Optima on this machine: the SQL Server stand-in (stubs/SqlServer), fastcgi-mono-server4 with the
# site (src/*.asmx, src/Web.config, src/bin) and nginx in front. "./start.sh stop" stops what it started.
# JK_HOME (default /var/lib/jk_api_optima), JK_HTTP_PORT (8080), JK_FCGI_PORT (9000) and JK_SQL_PORT (14330) choose
# the instance; JK_NO_BUILD=1 skips the build.
set -e
ROOT=$(cd "$(dirname "$0")" && pwd)
H=${JK_HOME:-/var/lib/jk_api_optima}
HTTP_PORT=${JK_HTTP_PORT:-8080}; FCGI_PORT=${JK_FCGI_PORT:-9000}; SQL_PORT=${JK_SQL_PORT:-14330}

stop() {
    local pids=""
    for p in "$H"/*.pid; do [ -f "$p" ] && pids="$pids $(cat "$p")"; rm -f "$p"; done
    for pid in $pids; do kill "$pid" 2>/dev/null || true; done
    # A restart waits (up to 5 s each) until the old processes have let go of their ports.
    for pid in $pids; do for i in $(seq 1 50); do kill -0 "$pid" 2>/dev/null || break; sleep 0.1; done; done
    return 0
}
if [ "$1" = "stop" ]; then stop; exit 0; fi
stop

if [ "$JK_NO_BUILD" != "1" ]; then
    flock /tmp/jk_build.lock dotnet build "$ROOT/src/JKAPIOptima.vbproj" -v q -nologo >/dev/null
    flock /tmp/jk_build.lock dotnet build "$ROOT/stubs/SqlServer/SqlServer.vbproj" -v q -nologo >/dev/null
fi

mkdir -p "$H/Bazy" "$H/Kopie" "$H/Wzory" "$H/Logi" "$H/site" "$H/work" "$H/nginx_tmp"
cp "$ROOT"/src/*.asmx "$H/site/"
ln -sfn "$ROOT/src/bin" "$H/site/bin"
sed -e "s#/var/lib/jk_api_optima#$H#g" -e "s#127.0.0.1,14330#127.0.0.1,$SQL_PORT#g" "$ROOT/src/Web.config" > "$H/site/Web.config"

# The ERP login changes into the ERP's Windows install folder (a literal path in GenerujDokumenty.vb). On Linux it is a
# relative folder name: a folder of that name in the working directory, holding a link of that name to itself.
ERP_DIR=$(grep -o 'CurrentDirectory = "[^"]*"' "$ROOT/src/GenerujDokumenty.vb" | head -1 | cut -d'"' -f2)
mkdir -p "$H/work/$ERP_DIR"
[ -e "$H/work/$ERP_DIR/$ERP_DIR" ] || ln -s . "$H/work/$ERP_DIR/$ERP_DIR"

# SQL Server stand-in: data folder = Sciezka_do_baz_Optimy; login, catalogs and seed as in src/Web.config.
dotnet "$ROOT/stubs/SqlServer/bin/SqlServer.dll" "$SQL_PORT" "$H/Bazy" sa JkApi.2026 KNF_Konfiguracja Firma_Demo ADMIN admin \
    > "$H/sql.log" 2>&1 &
echo $! > "$H/sql.pid"
for i in $(seq 1 100); do grep -q ready "$H/sql.log" && break; sleep 0.2; done

(cd "$H/work" && exec fastcgi-mono-server4 /applications=/:"$H/site" /socket=tcp:127.0.0.1:$FCGI_PORT) > "$H/fastcgi.log" 2>&1 &
echo $! > "$H/fastcgi.pid"

sed -e "s#@HOME@#$H#g" -e "s#@HTTP_PORT@#$HTTP_PORT#g" -e "s#@FCGI_PORT@#$FCGI_PORT#g" "$ROOT/deploy/nginx.conf" > "$H/nginx.conf"
nginx -c "$H/nginx.conf" -p "$H"

for i in $(seq 1 150); do
    curl -s -m 60 -X POST "http://127.0.0.1:$HTTP_PORT/JK_API_Optima.asmx/JK_czas_serwera" | grep -q success && break
    sleep 0.4
done
echo "JK_API_Optima: http://127.0.0.1:$HTTP_PORT/JK_API_Optima.asmx (home $H)"
