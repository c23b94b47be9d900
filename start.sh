#!/usr/bin/env bash
# Builds the page, starts PostgreSQL (creating its role, database and schema where they are missing) and serves
# src/ with fastcgi-mono-server4 behind nginx on 127.0.0.1:8080.
set -euo pipefail
cd "$(dirname "$0")"
root=$PWD
dotnet build src/App.vbproj -nologo -v q

pg_ctlcluster 15 main start 2>/dev/null || true
until pg_isready -q -h 127.0.0.1; do sleep 1; done
admin() { runuser -u postgres -- psql -qtAX -c "$1"; }
db() { PGPASSWORD=viewhosts psql -h 127.0.0.1 -U viewhosts -d viewhosts -qtAX -v ON_ERROR_STOP=1 "$@"; }
[ -n "$(admin "SELECT 1 FROM pg_roles WHERE rolname = 'viewhosts'")" ] || admin "CREATE ROLE viewhosts LOGIN PASSWORD 'viewhosts'"
[ -n "$(admin "SELECT 1 FROM pg_database WHERE datname = 'viewhosts'")" ] || admin "CREATE DATABASE viewhosts OWNER viewhosts"
[ -n "$(db -c "SELECT to_regclass('hosts')")" ] || db -f src/schema.sql

# The web server's files, with this folder's path in them, go into obj/.
mkdir -p obj
pkill -f "fastcgi-mono-server4.exe /applications" || true
pkill -f "nginx -c .*/obj/nginx.conf" && sleep 1 || true
cat > obj/nginx.conf <<CONF
pid $root/obj/nginx.pid;
error_log $root/obj/nginx.log;
events {}
http {
    access_log off;
    server {
        listen 127.0.0.1:8080;
        root $root/src;
        location / {
            include /etc/nginx/fastcgi_params;
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_param PATH_INFO "";
            fastcgi_pass 127.0.0.1:9000;
        }
    }
}
CONF
setsid nohup fastcgi-mono-server4 /applications=/:"$root/src" /socket=tcp:127.0.0.1:9000 > obj/fastcgi.log 2>&1 < /dev/null &
nginx -c "$root/obj/nginx.conf"
for i in $(seq 60); do curl -s -o /dev/null -m 60 http://127.0.0.1:8080/viewhosts.aspx && break; sleep 2; done
echo "The page: http://127.0.0.1:8080/viewhosts.aspx"
