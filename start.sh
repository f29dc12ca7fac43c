#!/bin/bash
# Builds the page, assembles the site in .site/, starts PostgreSQL (schema on first run), the Mono
# FastCGI server and nginx on 127.0.0.1:$PORT, and prints the page's URL.
set -e
cd "$(dirname "$0")"
root=$(pwd)
site=$root/.site
run=$root/.run
PORT=${PORT:-8080}
FASTCGI_PORT=${FASTCGI_PORT:-9000}

dotnet build src/App.vbproj -c Release -o "$site/bin" -nologo -v q
mkdir -p "$site/IP" "$site/App_Data" "$run"
cp src/PrintDisbill.aspx "$site/IP/"
cp -r src/Html src/Web.config stubs/Login.aspx "$site/"

pg_ctlcluster 15 main start 2>/dev/null || pg_ctlcluster 15 main status >/dev/null
if ! runuser -u postgres -- psql -tAc "SELECT 1 FROM pg_database WHERE datname = 'hospital'" | grep -q 1; then
    runuser -u postgres -- psql -q -c "CREATE ROLE hospital LOGIN PASSWORD 'hospital'"
    runuser -u postgres -- psql -q -c "CREATE DATABASE hospital OWNER hospital"
    PGPASSWORD=hospital psql -q -h 127.0.0.1 -U hospital hospital -f src/App_Data/schema.sql
fi

for pidfile in "$run/fastcgi.pid" "$run/nginx.pid"; do
    [ -f "$pidfile" ] && kill "$(cat "$pidfile")" 2>/dev/null || true
done
sleep 1
PATH=$root/stubs:$PATH MONO_IOMAP=all nohup fastcgi-mono-server4 /applications=/:"$site" \
    /socket=tcp:127.0.0.1:$FASTCGI_PORT > "$run/fastcgi.log" 2>&1 &
echo $! > "$run/fastcgi.pid"

cat > "$run/nginx.conf" <<CONF
daemon on;
pid $run/nginx.pid;
error_log $run/nginx-error.log;
events {}
http {
    access_log off;
    client_body_temp_path $run;
    fastcgi_temp_path $run;
    server {
        listen 127.0.0.1:$PORT;
        location / {
            include /etc/nginx/fastcgi_params;
            fastcgi_param PATH_INFO "";
            fastcgi_param SCRIPT_FILENAME $site\$fastcgi_script_name;
            fastcgi_pass 127.0.0.1:$FASTCGI_PORT;
        }
    }
}
CONF
nginx -c "$run/nginx.conf"

url=http://127.0.0.1:$PORT/IP/PrintDisbill.aspx
for i in $(seq 60); do
    curl -sf -o /dev/null "$url" && break
    sleep 1
done
echo "$url"
