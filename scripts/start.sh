#!/usr/bin/env bash
# The start command: installs what is needed, starts PostgreSQL with fresh databases, builds the solution and
# serves the web application (001_OBRIVIA/src) on http://127.0.0.1:8080: nginx in front of fastcgi-mono-server4.
# A previous run is stopped first. Logs: /tmp/obrivia-fastcgi.log, /tmp/obrivia-nginx-*.log.
set -euo pipefail
cd "$(dirname "$0")/.."
bash scripts/setup.sh
dotnet build OBRIVIA.sln -nologo -v q

for f in /tmp/obrivia-nginx.pid /tmp/obrivia-fastcgi.pid; do
  pid=$(cat "$f" 2>/dev/null || true)
  if [ -n "$pid" ] && kill "$pid" 2>/dev/null; then
    while kill -0 "$pid" 2>/dev/null; do sleep 0.2; done
  fi
  rm -f "$f"
done

mkdir -p /tmp/obrivia-nginx
setsid nohup fastcgi-mono-server4 /applications=/:"$PWD/001_OBRIVIA/src" /socket=tcp:127.0.0.1:9001 \
  >/tmp/obrivia-fastcgi.log 2>&1 </dev/null &
echo $! >/tmp/obrivia-fastcgi.pid
nginx -p "$PWD/" -c scripts/nginx.conf

# The first request compiles the markup: wait for the sign-in page.
for i in $(seq 180); do
  code=$(curl -s -o /dev/null -w '%{http_code}' http://127.0.0.1:8080/login.aspx || true)
  [ "$code" = 200 ] && break
  sleep 1
done
if [ "$code" != 200 ]; then
  echo "The web application did not answer (HTTP $code); see /tmp/obrivia-fastcgi.log." >&2
  exit 1
fi
echo "The web application answers on http://127.0.0.1:8080/ (sign in at /login.aspx as admin / obrivia)."
