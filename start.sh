#!/usr/bin/env bash
# Builds ObbeLia and serves src/ (the site root) on http://127.0.0.1:PORT/ through
# fastcgi-mono-server4 behind nginx.   Usage: bash start.sh [PORT]   |   bash start.sh stop [PORT]
set -euo pipefail
cd "$(dirname "$0")"
ROOT="$PWD/src"
if [ "${1:-}" = stop ]; then PORT="${2:-8080}"; else PORT="${1:-8080}"; fi
FCGI=$((PORT + 1000))
RUN="$PWD/.run/$PORT"
stop() {
  [ -f "$RUN/nginx.pid" ] && kill "$(cat "$RUN/nginx.pid")" 2>/dev/null || true
  [ -f "$RUN/fcgi.pid" ] && kill "$(cat "$RUN/fcgi.pid")" 2>/dev/null || true
  sleep 1; rm -f "$RUN"/*.pid
}
if [ "${1:-}" = stop ]; then stop; exit 0; fi
stop
mkdir -p "$RUN"
dotnet build src/ObbeLia.vbproj -nologo -v q
if [ ! -f src/machineKey.config ]; then
  printf '<machineKey validationKey="%s" decryptionKey="%s" validation="HMACSHA256" decryption="AES" />\n' \
    "$(head -c 64 /dev/urandom | od -An -tx1 | tr -d ' \n')" "$(head -c 32 /dev/urandom | od -An -tx1 | tr -d ' \n')" > src/machineKey.config
fi
cat > "$RUN/nginx.conf" <<CONF
daemon on; pid $RUN/nginx.pid; error_log $RUN/nginx.log;
events {}
http { access_log off; client_max_body_size 100m; client_body_temp_path $RUN;
  fastcgi_temp_path $RUN; proxy_temp_path $RUN; uwsgi_temp_path $RUN; scgi_temp_path $RUN;
  server { listen 127.0.0.1:$PORT; root $ROOT;
    location / { fastcgi_pass 127.0.0.1:$FCGI; include /etc/nginx/fastcgi_params;
                 fastcgi_param PATH_INFO ""; fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name; } } }
CONF
MONO_IOMAP=all nohup fastcgi-mono-server4 /applications=/:"$ROOT/" /socket=tcp:127.0.0.1:$FCGI > "$RUN/fcgi.log" 2>&1 &
echo $! > "$RUN/fcgi.pid"
nginx -c "$RUN/nginx.conf"
for i in $(seq 1 60); do
  code=$(curl -s -o /dev/null -w '%{http_code}' -m 120 "http://127.0.0.1:$PORT/_engine/Tools_About.aspx" || true)
  [ "$code" != 502 ] && [ "$code" != 000 ] && break; sleep 1
done
echo "ObbeLia is served on http://127.0.0.1:$PORT/_engine/default.aspx"
