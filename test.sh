#!/usr/bin/env bash
# Serves src/ on 80/443 and a copy of it with TestWithoutSSL=Y on 8080/8443, runs the tests
# against them and stops all it started.
set -e
cd "$(dirname "$0")"
COPY=$(mktemp -d)
stop() {
  kill $(jobs -p) 2>/dev/null || true
  wait
  rm -rf "$COPY"
  dotnet build-server shutdown >/dev/null 2>&1 || true
}
trap stop EXIT
serve() {
  "$@" &
  for i in $(seq 60); do curl -skf -o /dev/null "$URL" && return; sleep 1; done
}
URL=http://127.0.0.1/Default.aspx serve ./start.sh
cp -r src/. "$COPY"
sed -i 's/"TestWithoutSSL" value="N"/"TestWithoutSSL" value="Y"/' "$COPY/web.config"
URL=https://127.0.0.1:8443/Default.aspx SITE="$COPY" HTTP_PORT=8080 HTTPS_PORT=8443 serve ./start.sh
dotnet test tests
