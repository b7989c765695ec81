#!/usr/bin/env bash
# The start command: installs what is needed, starts PostgreSQL with fresh databases, builds the solution and
# serves the web application (OBRIVIA.WebApp) on http://127.0.0.1:8080: nginx in front of fastcgi-mono-server4.
# A previous run is stopped first. Logs: /tmp/obrivia-fastcgi.log, /tmp/obrivia-nginx-*.log, /tmp/obrivia-azuredirectory.log.
set -euo pipefail
cd "$(dirname "$0")/.."
# What starts below (servers, build servers) must not hold a caller's lock file open: close inherited *.lock descriptors.
for fd in /proc/$$/fd/*; do case "$(readlink "$fd" || true)" in *.lock) eval "exec ${fd##*/}>&-" ;; esac; done
bash scripts/setup.sh
dotnet build OBRIVIA.sln -nologo -v q

for f in /tmp/obrivia-nginx.pid /tmp/obrivia-fastcgi.pid /tmp/obrivia-azuredirectory.pid /tmp/obrivia-blobstorage.pid /tmp/obrivia-formrecognizer.pid; do
  pid=$(cat "$f" 2>/dev/null || true)
  if [ -n "$pid" ] && kill "$pid" 2>/dev/null; then
    while kill -0 "$pid" 2>/dev/null; do sleep 0.2; done
  fi
  rm -f "$f"
done
# The daemons must not keep a caller's lock (flock FILE cmd hands its locked file down as fd 3).
for fd in $(ls /proc/$$/fd); do if [ "$fd" -gt 2 ] && [ "$fd" -lt 10 ]; then eval "exec $fd>&-"; fi; done

# The Azure directory stand-in (stubs/AzureDirectory) with the client registered in Web.config.
setsid nohup mono stubs/AzureDirectory/bin/Debug/AzureDirectory.exe 8085 obrivia-portal obrivia-secret \
  >/tmp/obrivia-azuredirectory.log 2>&1 </dev/null &
echo $! >/tmp/obrivia-azuredirectory.pid
# Blob storage and form recognition stand-ins (stubs/BlobStorage, stubs/FormRecognizer) with the account, key and
# container of the AZURE_* / AI_* settings; logs /tmp/obrivia-blobstorage.log, /tmp/obrivia-formrecognizer.log.
setsid nohup mono stubs/BlobStorage/bin/Debug/BlobStorage.exe 10000 obrivia b2JyaXZpYS1zdG9yYWdlLWtleQ== documents \
  >/tmp/obrivia-blobstorage.log 2>&1 </dev/null &
echo $! >/tmp/obrivia-blobstorage.pid
setsid nohup mono stubs/FormRecognizer/bin/Debug/FormRecognizer.exe 8086 obrivia-ai-key \
  >/tmp/obrivia-formrecognizer.log 2>&1 </dev/null &
echo $! >/tmp/obrivia-formrecognizer.pid
# The mail module's IMAP server (Dovecot on 127.0.0.1:1143) with a fresh test mailbox.
bash scripts/mailbox.sh

mkdir -p /tmp/obrivia-nginx
setsid nohup fastcgi-mono-server4 /applications=/:"$PWD/OBRIVIA.WebApp" /socket=tcp:127.0.0.1:9001 \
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
