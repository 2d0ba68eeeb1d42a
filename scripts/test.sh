#!/usr/bin/env bash
# Builds everything, starts the servers the tests need, runs all the tests, stops the servers.
set -e
cd "$(dirname "$0")/.."
export LANG=pt_BR MONO_IOMAP=all DOTNET_CLI_UI_LANGUAGE=en
export RUN_DIR=${RUN_DIR:-$PWD/.run}
dotnet build CentralDranolixNet.slnx
trap 'bash scripts/servers.sh stop' EXIT
bash scripts/servers.sh start
export DRANOLIX_CONNECTION="server=127.0.0.1,1433;uid=dranolix;pwd=dranolix;database=GERAL"
export TOTALVOICE_URL="http://127.0.0.1:${TOTALVOICE_PORT:-8085}/sms" TOTALVOICE_TOKEN=${TOTALVOICE_TOKEN:-token-exemplo} TOTALVOICE_FILE="$RUN_DIR/sms.txt"
dotnet test tests/Tests.vbproj --no-build 2>&1 | tee "$RUN_DIR/test.log"
status=${PIPESTATUS[0]}
# The plain closing line: N passed, N failed.
sed -n 's/.*Failed: *\([0-9]*\), Passed: *\([0-9]*\).*/\2 passed, \1 failed/p' "$RUN_DIR/test.log" | tail -1
exit "$status"
