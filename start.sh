#!/usr/bin/env bash
# Starts the site on 127.0.0.1: the SQL Server stand-in (fresh databases from src/App_Data/RstDatabase.sql and the
# demo ERP database), then fastcgi-mono-server4 behind nginx. Prints the URL and runs until stopped.
# SITE (default src/), WEB_PORT (8080), FCGI_PORT (9009) and DATA_DIR (the databases) may be set;
# SKIP_BUILD=1 skips the build.
set -e
root=$(cd "$(dirname "$0")" && pwd)
SITE=$(cd "${SITE:-$root/src}" && pwd)
WEB_PORT=${WEB_PORT:-8080}
FCGI_PORT=${FCGI_PORT:-9009}
run=$(mktemp -d /tmp/logodepo.XXXXXX)
[ -n "$SKIP_BUILD" ] || "$root/build.sh" >&2
trap 'kill $(jobs -p) 2>/dev/null; rm -rf "$run"' EXIT
trap 'exit 0' TERM INT

setting() { sed -n "s/^$1=\(.*\)\r\?$/\1/p" "$SITE/ayar.ini" | tr -d '\r' | head -n 1; }
: >"$run/sqlserver.log"
dotnet "$root/stubs/sqlserver/bin/out/SqlServerStandIn.dll" "$(setting sqlport)" "${DATA_DIR:-$run/data}" \
    "$(setting RstDatabase)=$SITE/App_Data/RstDatabase.sql" "$(setting LogoDatabase)=$root/stubs/sqlserver/LogoDemo.sql" >"$run/sqlserver.log" 2>&1 &
for i in $(seq 1 60); do grep -q "stand-in on" "$run/sqlserver.log" && break; sleep 0.5; done
grep -q "stand-in on" "$run/sqlserver.log" || { cat "$run/sqlserver.log" >&2; exit 1; }

export MONO_IOMAP=all LD_LIBRARY_PATH="$root/stubs/kernel32${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}"
fastcgi-mono-server4 /applications=/:"$SITE" /socket=tcp:127.0.0.1:$FCGI_PORT >"$run/fastcgi.log" 2>&1 &
cat >"$run/nginx.conf" <<NGINX
daemon off;
pid $run/nginx.pid;
error_log $run/error.log;
events {}
http {
    access_log off;
    client_body_temp_path $run/body;
    fastcgi_temp_path $run/fastcgi;
    proxy_temp_path $run/proxy;
    uwsgi_temp_path $run/uwsgi;
    scgi_temp_path $run/scgi;
    server {
        listen 127.0.0.1:$WEB_PORT;
        root $SITE;
        location / {
            include /etc/nginx/fastcgi_params;
            fastcgi_param PATH_INFO "";
            # Mono names the header after the parameter under the site's culture, tr-TR, where COOKIE lowercases to "cookıe".
            fastcgi_param HTTP_Cookie \$http_cookie;
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_pass 127.0.0.1:$FCGI_PORT;
            fastcgi_read_timeout 300s;
        }
    }
}
NGINX
nginx -c "$run/nginx.conf" &
for i in $(seq 1 120); do
    curl -sf -o /dev/null "http://127.0.0.1:$WEB_PORT/ayar.aspx" && break
    sleep 1
done
echo "http://127.0.0.1:$WEB_PORT/"
wait
