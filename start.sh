#!/usr/bin/env bash
# Serves the site (src/ by default) in its real host: Mono's fastcgi-mono-server4 behind nginx,
# http and https on 127.0.0.1. SITE, HTTP_PORT and HTTPS_PORT override the site folder and ports.
set -e
cd "$(dirname "$0")"
SITE=$(realpath "${SITE:-src}")
HTTP_PORT=${HTTP_PORT:-80}
HTTPS_PORT=${HTTPS_PORT:-443}
dotnet build src -v q -nologo
RUN=$(mktemp -d)
openssl req -x509 -newkey rsa:2048 -nodes -days 2 -subj /CN=127.0.0.1 \
  -keyout "$RUN/key.pem" -out "$RUN/cert.pem" 2>/dev/null
cat > "$RUN/nginx.conf" <<CONF
user root;
daemon off;
pid $RUN/nginx.pid;
error_log $RUN/error.log;
events {}
http {
  access_log off;
  server {
    listen 127.0.0.1:$HTTP_PORT;
    listen 127.0.0.1:$HTTPS_PORT ssl;
    ssl_certificate $RUN/cert.pem;
    ssl_certificate_key $RUN/key.pem;
    root $SITE;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_param PATH_INFO "";
      fastcgi_pass unix:$RUN/fastcgi.sock;
    }
  }
}
CONF
fastcgi-mono-server4 --applications=/:"$SITE" --socket=unix:"$RUN/fastcgi.sock" &
MONO=$!
nginx -p "$RUN" -e "$RUN/error.log" -c "$RUN/nginx.conf" &
NGINX=$!
trap 'kill $MONO $NGINX 2>/dev/null; wait; rm -rf "$RUN"' EXIT
trap 'exit 0' INT TERM
echo "serving $SITE on http://127.0.0.1:$HTTP_PORT and https://127.0.0.1:$HTTPS_PORT"
wait
