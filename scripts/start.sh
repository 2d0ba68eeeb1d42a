#!/usr/bin/env bash
# Starts everything, then the program: PostgreSQL, the SQL Server replacement with the schema and
# the example rows (src/sql/Exemplo.sql), the SMS API replacement, an SMTP server on
# 127.0.0.1:2525 that prints each message, and the service under Mono, one pass every PAUSA
# seconds (60). Ctrl+C stops it all. Each start begins on a fresh database.
set -e
cd "$(dirname "$0")/.."
export LANG=pt_BR MONO_IOMAP=all DOTNET_CLI_UI_LANGUAGE=en RUN_DIR=${RUN_DIR:-$PWD/.run}
dotnet build CentralDranolixNet.slnx
trap 'bash scripts/servers.sh stop' EXIT
EXEMPLO=src/sql/Exemplo.sql bash scripts/servers.sh start
python3 -m smtpd -n -c DebuggingServer 127.0.0.1:2525 &
echo $! > "$RUN_DIR/smtp.pid"
echo "SMS sent: $RUN_DIR/sms.txt"
mono src/bin/Debug/net48/CentralDranolixNet.exe "server=127.0.0.1,1433;uid=dranolix;pwd=dranolix;database=GERAL" "${PAUSA:-60}"
