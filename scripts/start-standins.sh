#!/usr/bin/env bash
# Starts the hosts the libraries talk to, on 127.0.0.1, in the background:
#   Azurite (Azure Blob Storage emulator, npm)   http://127.0.0.1:10000/devstoreaccount1
#   stubs/Hosts (the HTTP stand-ins)             http://127.0.0.1:5080  (/rentvine, /manageamerica, ...)
#   stubs/SqlServer (SQL Server stand-in, TDS)   127.0.0.1:14330, loaded from database/*.sql
# Each one's PID goes to $STANDINS_DIR/<name>.pid and its output to $STANDINS_DIR/<name>.log.
#   scripts/start-standins.sh         start what is not running yet, wait until each answers
#   scripts/start-standins.sh stop    stop what was started
set -euo pipefail

ROOT="$(cd "$(dirname "$0")/.." && pwd)"
STANDINS_DIR="${STANDINS_DIR:-/tmp/alvinex-standins}"
AZURITE_BLOB_PORT="${AZURITE_BLOB_PORT:-10000}"
HOSTS_URL="${HOSTS_URL:-http://127.0.0.1:5080}"
SQLSERVER_PORT="${SQLSERVER_PORT:-14330}"
mkdir -p "$STANDINS_DIR"

running() { [ -f "$STANDINS_DIR/$1.pid" ] && kill -0 "$(cat "$STANDINS_DIR/$1.pid")" 2>/dev/null; }

# stop NAME: TERM, and KILL if it has not exited after 5 s (Azurite closes its port but may linger)
stop() {
  running "$1" || { rm -f "$STANDINS_DIR/$1.pid"; return 0; }
  local pid; pid="$(cat "$STANDINS_DIR/$1.pid")"
  kill "$pid"
  for _ in $(seq 1 10); do kill -0 "$pid" 2>/dev/null || break; sleep 0.5; done
  kill -0 "$pid" 2>/dev/null && kill -9 "$pid"
  rm -f "$STANDINS_DIR/$1.pid"; echo "stopped $1"
}

# in_use NAME URL: something not started here already answers at URL
in_use() { curl -s -o /dev/null "$2" && { echo "$2 is taken by another process; set the port variables above" >&2; return 0; }; return 1; }

# wait_for NAME URL: until the URL gives any HTTP answer (60 s at most)
wait_for() {
  for _ in $(seq 1 120); do
    if curl -s -o /dev/null "$2"; then echo "$1 answers at $2"; return 0; fi
    running "$1" || { echo "$1 exited, see $STANDINS_DIR/$1.log" >&2; tail -20 "$STANDINS_DIR/$1.log" >&2; return 1; }
    sleep 0.5
  done
  echo "$1 did not answer at $2" >&2; return 1
}

if [ "${1:-}" = "stop" ]; then
  stop hosts
  stop sqlserver
  stop azurite
  exit 0
fi

# Azurite
if ! running azurite && ! in_use azurite "http://127.0.0.1:$AZURITE_BLOB_PORT/"; then
  [ -x "$ROOT/node_modules/.bin/azurite-blob" ] || (cd "$ROOT" && npm ci --no-audit --no-fund)
  mkdir -p "$STANDINS_DIR/azurite"
  "$ROOT/node_modules/.bin/azurite-blob" --blobHost 127.0.0.1 --blobPort "$AZURITE_BLOB_PORT" \
    --location "$STANDINS_DIR/azurite" --skipApiVersionCheck --loose --disableTelemetry >"$STANDINS_DIR/azurite.log" 2>&1 &
  echo $! >"$STANDINS_DIR/azurite.pid"
fi

# stubs/Hosts (run from its output folder, so its appsettings.json is read)
if ! running hosts && ! in_use hosts "$HOSTS_URL/"; then
  dotnet build "$ROOT/stubs/Hosts/Hosts.csproj" -c Release -o "$STANDINS_DIR/hosts-bin" -v q -nologo >"$STANDINS_DIR/hosts-build.log" 2>&1 \
    || { cat "$STANDINS_DIR/hosts-build.log" >&2; exit 1; }
  (cd "$STANDINS_DIR/hosts-bin" && DbBridge__ConnectionString="Server=127.0.0.1,$SQLSERVER_PORT;Database=Alvinex;User ID=sa;Password=x;Encrypt=False" \
    exec dotnet Hosts.dll --urls "$HOSTS_URL" >"$STANDINS_DIR/hosts.log" 2>&1) &
  echo $! >"$STANDINS_DIR/hosts.pid"
fi

# stubs/SqlServer (a fresh in-memory database from database/*.sql at each start)
if ! running sqlserver && ! (exec 3<>"/dev/tcp/127.0.0.1/$SQLSERVER_PORT") 2>/dev/null; then
  dotnet build "$ROOT/stubs/SqlServer/SqlServer.csproj" -c Release -o "$STANDINS_DIR/sqlserver-bin" -v q -nologo >"$STANDINS_DIR/sqlserver-build.log" 2>&1 \
    || { cat "$STANDINS_DIR/sqlserver-build.log" >&2; exit 1; }
  dotnet "$STANDINS_DIR/sqlserver-bin/Stubs.SqlServer.dll" --port "$SQLSERVER_PORT" --schema "$ROOT/database" >"$STANDINS_DIR/sqlserver.log" 2>&1 &
  echo $! >"$STANDINS_DIR/sqlserver.pid"
fi
for _ in $(seq 1 60); do (exec 3<>"/dev/tcp/127.0.0.1/$SQLSERVER_PORT") 2>/dev/null && break; sleep 0.5; done
(exec 3<>"/dev/tcp/127.0.0.1/$SQLSERVER_PORT") 2>/dev/null || { echo "sqlserver did not answer on $SQLSERVER_PORT" >&2; cat "$STANDINS_DIR/sqlserver.log" >&2; exit 1; }
echo "sqlserver answers at 127.0.0.1:$SQLSERVER_PORT"

wait_for azurite "http://127.0.0.1:$AZURITE_BLOB_PORT/devstoreaccount1?comp=list"
wait_for hosts "$HOSTS_URL/"
