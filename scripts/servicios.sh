#!/usr/bin/env bash
# Levanta lo que el add-on necesita en esta máquina: PostgreSQL con la base del add-on (db/) y el stand-in de
# SQL Server (stubs/SqlServer) en 127.0.0.1:1433. Con --nueva, la base se vuelve a crear desde db/; con --pruebas,
# igual pero sin los datos de ejemplo (cada prueba crea los suyos).
set -euo pipefail
raiz=$(cd "$(dirname "$0")/.." && pwd)
export MSBUILDDISABLENODEREUSE=1 DOTNET_CLI_USE_MSBUILD_SERVER=0 UseSharedCompilation=false
pg() { su postgres -c "psql -qtA -v ON_ERROR_STOP=1 -c 'set client_min_messages=warning' $*"; }

[ -n "$(pg_lsclusters -h 2>/dev/null)" ] || pg_createcluster 15 main >/dev/null
pg_lsclusters -h | grep -q online || pg_ctlcluster 15 main start
[ "$(pg "-c \"select 1 from pg_roles where rolname='addon'\"")" = 1 ] || pg "-c \"create role addon login password 'addon'\""
pg "-c 'grant pg_read_server_files, pg_write_server_files to addon'"
if [ "${1:-}" = --pruebas ] || [ "${1:-}" = --nueva ]; then pg "-c 'drop database if exists addon with (force)'"; fi
if [ "$(pg "-c \"select 1 from pg_database where datname='addon'\"")" != 1 ]; then
  pg "-c 'create database addon owner addon'"
  for f in "$raiz"/db/*.sql; do
    [ "${1:-}" = --pruebas ] && [[ $f == *datos_ejemplo* ]] && continue
    PGPASSWORD=addon psql -qX -v ON_ERROR_STOP=1 -h 127.0.0.1 -U addon -d addon -f "$f" >/dev/null; done
fi

if ! (exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null; then
  dotnet build "$raiz/stubs/SqlServer" -c Release -v q -nologo >/dev/null
  (cd "$raiz/stubs/SqlServer" && nohup dotnet bin/Release/net10.0/SqlServer.dll </dev/null >/tmp/sqlserver-standin.log 2>&1 &) >/dev/null 2>&1
  for _ in $(seq 50); do (exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null && break; sleep 0.2; done
fi
