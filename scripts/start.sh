#!/bin/bash
# Starts the print-preview page: PostgreSQL (database "emr", schema loaded when missing), the build,
# fastcgi-mono-server4 and nginx on 127.0.0.1. PORT (default 8080) is the web port.
set -e
ROOT="$(cd "$(dirname "$0")/.." && pwd)"
PORT="${PORT:-8080}"
FCGI_PORT="${FCGI_PORT:-9000}"
RUN=/tmp/emr-run-$PORT
mkdir -p "$RUN"

pg_ctlcluster 15 main start 2>/dev/null || true
until runuser -u postgres -- psql -qtAc "SELECT 1" >/dev/null 2>&1; do sleep 1; done
if [ -z "$(runuser -u postgres -- psql -qtAc "SELECT 1 FROM pg_roles WHERE rolname='emr'")" ]; then
    runuser -u postgres -- psql -qc "CREATE ROLE emr LOGIN PASSWORD 'emr'"
fi
if [ -z "$(runuser -u postgres -- psql -qtAc "SELECT 1 FROM pg_database WHERE datname='emr'")" ]; then
    runuser -u postgres -- psql -qc "CREATE DATABASE emr OWNER emr"
    PGPASSWORD=emr psql -q -h 127.0.0.1 -U emr -d emr -v ON_ERROR_STOP=1 -f "$ROOT/db/schema.sql"
fi

dotnet build "$ROOT/src/App.vbproj" -nologo -v q -c Release -o "$ROOT/web/bin"

for name in fcgi nginx; do
    if [ -f "$RUN/$name.pid" ]; then kill "$(cat "$RUN/$name.pid")" 2>/dev/null || true; rm -f "$RUN/$name.pid"; fi
done
sleep 1

cat > "$RUN/nginx.conf" <<CONF
worker_processes 1;
pid $RUN/nginx.pid;
error_log $RUN/nginx-error.log;
events { worker_connections 64; }
http {
    access_log off;
    client_body_temp_path $RUN/body;
    fastcgi_temp_path $RUN/fastcgi;
    server {
        listen 127.0.0.1:$PORT;
        root $ROOT/web;
        location / {
            include /etc/nginx/fastcgi_params;
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_pass 127.0.0.1:$FCGI_PORT;
        }
    }
}
CONF
MONO_IOMAP=all nohup fastcgi-mono-server4 /applications=/:"$ROOT/web/" /socket=tcp:127.0.0.1:$FCGI_PORT >"$RUN/fcgi.log" 2>&1 &
echo $! > "$RUN/fcgi.pid"
nginx -c "$RUN/nginx.conf"

for i in $(seq 1 60); do
    if curl -sf -o /dev/null "http://127.0.0.1:$PORT/Login.aspx"; then break; fi
    sleep 1
done
echo "Serving http://127.0.0.1:$PORT/EMR/PrintPreview.aspx?Page=PATIENTINFO&PT_NO=..."
