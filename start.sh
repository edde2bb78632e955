#!/usr/bin/env bash
# Starts the web log analyser on http://127.0.0.1:${PORT:-8080}/ and runs until stopped:
# PostgreSQL holds the database, mono-fastcgi-server4 behind nginx serves src/.
set -euo pipefail
cd "$(dirname "$0")"
root=$PWD
port=${PORT:-8080}
fastcgi_port=${FASTCGI_PORT:-9000}
run=${RUN_DIR:-/tmp/weblog-run}

missing=""
command -v pg_ctlcluster >/dev/null || missing="$missing postgresql"
command -v nginx >/dev/null || missing="$missing nginx-light"
command -v fastcgi-mono-server4 >/dev/null || missing="$missing mono-fastcgi-server4"
command -v mcs >/dev/null || missing="$missing mono-devel"
if [ -n "$missing" ]; then
    apt-get update
    DEBIAN_FRONTEND=noninteractive apt-get install -y $missing
fi

cluster=$(pg_lsclusters -h | awk 'NR==1 {print $1 " " $2}')
pg_ctlcluster $cluster status >/dev/null || pg_ctlcluster $cluster start
until pg_isready -q -h 127.0.0.1; do sleep 1; done
sql() { su postgres -c "psql -qtA -c \"$1\""; }
[ "$(sql "SELECT 1 FROM pg_roles WHERE rolname = 'weblog'")" = 1 ] || sql "CREATE ROLE weblog LOGIN PASSWORD 'weblog'"
[ "$(sql "SELECT 1 FROM pg_database WHERE datname = 'weblog'")" = 1 ] || sql "CREATE DATABASE weblog OWNER weblog"
PGPASSWORD=weblog PGOPTIONS="-c client_min_messages=warning" psql -q -v ON_ERROR_STOP=1 -h 127.0.0.1 -U weblog -d weblog -f src/WebLog.sql

dotnet build src/Project04.vbproj -nologo -v q

mkdir -p "$run"
cat > "$run/nginx.conf" <<CONF
pid $run/nginx.pid;
error_log $run/nginx-error.log;
events {}
http {
    access_log off;
    server {
        listen 127.0.0.1:$port;
        root $root/src;
        location = / { return 302 /default.aspx; }
        location / {
            include /etc/nginx/fastcgi_params;
            fastcgi_param PATH_INFO "";
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_pass 127.0.0.1:$fastcgi_port;
        }
    }
}
CONF
nginx -c "$run/nginx.conf"
trap 'nginx -c "$run/nginx.conf" -s stop' EXIT
trap exit INT TERM
echo "Site: http://127.0.0.1:$port/default.aspx"
MONO_IOMAP=all fastcgi-mono-server4 /applications=/:"$root/src" /socket=tcp:127.0.0.1:$fastcgi_port
