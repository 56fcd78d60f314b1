#!/usr/bin/env bash
# ./run.sh test            installs what is missing, starts PostgreSQL, creates the database, builds, runs all tests
# ./run.sh example [ANO]   the same set-up, then loads example/dados.sql and runs the example for that school year
set -euo pipefail
cd "$(dirname "$0")"
export MANUAIS_DB="${MANUAIS_DB:-Host=127.0.0.1;Port=5432;Database=manuais;Username=manuais;Password=manuais}"
export MANUAIS_DOWNLOADS="${MANUAIS_DOWNLOADS:-${TMPDIR:-/tmp}/manuais-downloads}"
export DOTNET_CLI_TELEMETRY_OPTOUT=1 DOTNET_NOLOGO=1

if ! command -v mono >/dev/null || ! command -v pg_ctlcluster >/dev/null; then
  apt-get update -q && DEBIAN_FRONTEND=noninteractive apt-get install -y -q mono-complete postgresql
fi
versao=$(ls /etc/postgresql | sort -n | tail -1)
# a server that does not answer on its socket leaves a pid file and socket lock behind: they are stale, and would stop a new start
if ! pg_isready -q; then
  rm -f "/var/lib/postgresql/$versao/main/postmaster.pid" /var/run/postgresql/.s.PGSQL.5432*
  pg_ctlcluster "$versao" main start
fi
sql() { runuser -u postgres -- psql -q -tA -c "$1"; }
[ "$(sql "SELECT 1 FROM pg_roles WHERE rolname='manuais'")" = 1 ] || sql "CREATE ROLE manuais LOGIN PASSWORD 'manuais'"
[ "$(sql "SELECT 1 FROM pg_database WHERE datname='manuais'")" = 1 ] || sql "CREATE DATABASE manuais OWNER manuais"
carrega() { PGPASSWORD=manuais PGOPTIONS=--client-min-messages=warning psql -q -h 127.0.0.1 -U manuais -d manuais -v ON_ERROR_STOP=1 -f "$1" >/dev/null; }
carrega src/Database/schema.sql

case "${1:-test}" in
  test)
    dotnet test tests/ManuaisEscolares.Tests.vbproj ;;
  example)
    carrega example/dados.sql
    dotnet build -v q -nologo example/Example.vbproj >/dev/null
    mono example/bin/Debug/net48/Example.exe "${2:-2025}" ;;
  *) echo "usage: $0 test | example [ANO]" >&2; exit 2 ;;
esac
