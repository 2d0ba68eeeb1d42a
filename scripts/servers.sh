#!/usr/bin/env bash
# Starts what the program and the tests talk to: PostgreSQL (a fresh database dranolix), the
# SQL Server replacement on 127.0.0.1:1433 with the schema (and the script named by EXEMPLO)
# applied through it, and the SMS API replacement. "servers.sh stop" ends what it started. Run after a build.
set -e
cd "$(dirname "$0")/.."
RUN=${RUN_DIR:-$PWD/.run}
mkdir -p "$RUN"
export TOTALVOICE_PORT=${TOTALVOICE_PORT:-8085} TOTALVOICE_TOKEN=${TOTALVOICE_TOKEN:-token-exemplo}

if [ "${1:-start}" = stop ]; then
  for f in "$RUN"/*.pid; do
    [ -f "$f" ] && kill "$(cat "$f")" 2>/dev/null || true
    rm -f "$f"
  done
  exit 0
fi

espera() { # port: waits until something listens there
  for _ in $(seq 1 150); do (exec 3<>/dev/tcp/127.0.0.1/$1) 2>/dev/null && return 0; sleep 0.2; done
  echo "nothing answers on port $1" >&2; return 1
}

pg_ctlcluster 15 main start 2>/dev/null || true
espera 5432
su postgres -c "psql -q -v ON_ERROR_STOP=1" <<'SQL'
DO $$ BEGIN
  IF NOT EXISTS (SELECT 1 FROM pg_roles WHERE rolname = 'dranolix') THEN
    CREATE ROLE dranolix LOGIN PASSWORD 'dranolix';
  END IF;
END $$;
DROP DATABASE IF EXISTS dranolix WITH (FORCE);
CREATE DATABASE dranolix OWNER dranolix;
SQL

dotnet stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll --port 1433 --schema src/sql/Schema.sql ${EXEMPLO:+--schema "$EXEMPLO"} \
  --user dranolix --password dranolix > "$RUN/sqlserver.log" 2>&1 &
echo $! > "$RUN/sqlserver.pid"
espera 1433

rm -f "$RUN/sms.txt"
dotnet stubs/TotalVoice/bin/Debug/net10.0/TotalVoice.dll --port "$TOTALVOICE_PORT" --token "$TOTALVOICE_TOKEN" \
  --file "$RUN/sms.txt" > "$RUN/totalvoice.log" 2>&1 &
echo $! > "$RUN/totalvoice.pid"
espera "$TOTALVOICE_PORT"
