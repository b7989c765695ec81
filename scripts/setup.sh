#!/usr/bin/env bash
# Installs what the project needs (only what is missing), starts PostgreSQL and creates the
# configuration, data and ERP databases fresh from db/. Idempotent.
set -euo pipefail
cd "$(dirname "$0")/.."

packages="mono-devel mono-fastcgi-server4 nginx-light libmono-system-web-mvc3.0-cil postgresql libgdiplus dovecot-imapd"
missing=""
for p in $packages; do dpkg -s "$p" >/dev/null 2>&1 || missing="$missing $p"; done
if [ -n "$missing" ]; then
  apt-get update -q
  DEBIAN_FRONTEND=noninteractive apt-get install -y -q $missing
fi

pg_lsclusters -h | grep -q online || service postgresql start
for i in $(seq 30); do su postgres -c "psql -qAtc 'select 1'" >/dev/null 2>&1 && break; sleep 1; done

pg() { su postgres -c "psql -v ON_ERROR_STOP=1 -qAt $*"; }
[ "$(pg "-c \"select count(*) from pg_roles where rolname='obrivia'\"")" = 1 ] ||
  pg "-c \"create role obrivia login password 'obrivia'\""
for db in conf data erp; do
  pg "-c 'drop database if exists obrivia_$db with (force)'"
  pg "-c 'create database obrivia_$db owner obrivia'"
  # The SQL Server stand-in's functions and operators first, then the database's own schema and seed.
  pg "-d obrivia_$db -f -" < db/standin.sql >/dev/null
  find db/$db -name '*.sql' | sort | xargs -r cat | pg "-d obrivia_$db -c 'set role obrivia' -f -" >/dev/null
done
