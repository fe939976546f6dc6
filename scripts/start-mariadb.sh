#!/usr/bin/env bash
# Starts the Rent Manager database stand-in: MariaDB from Debian's packages, without systemd, on 127.0.0.1, with
# database `rentmanager`, a user with a password for 127.0.0.1 and the schema in stubs/RentManagerDb/schema.sql.
# Installs mariadb-server with apt-get when it is missing. Safe to run again: a running server is reused and the
# schema only creates tables that are missing.
# Settings (environment): RM_DB_PORT (3306), RM_DB_NAME (rentmanager), RM_DB_USER (rentmanager),
# RM_DB_PASSWORD (rentmanager), RM_DB_DIR (/tmp/rentmanager-mariadb: data, socket, log).
# The connection string for MySQLHelper is printed at the end.
set -euo pipefail

PORT="${RM_DB_PORT:-3306}"
DB="${RM_DB_NAME:-rentmanager}"
DB_USER="${RM_DB_USER:-rentmanager}"
DB_PASSWORD="${RM_DB_PASSWORD:-rentmanager}"
DIR="${RM_DB_DIR:-/tmp/rentmanager-mariadb}"
SCHEMA="$(cd "$(dirname "$0")/.." && pwd)/stubs/RentManagerDb/schema.sql"
SOCK="$DIR/mariadb.sock"
export PATH="$PATH:/usr/sbin:/sbin"

if ! command -v mariadbd >/dev/null 2>&1; then
    SUDO=""; [ "$(id -u)" -ne 0 ] && SUDO="sudo"
    $SUDO apt-get update
    DEBIAN_FRONTEND=noninteractive $SUDO apt-get install -y mariadb-server
fi

ME="$(id -un)"
client() { mariadb --no-defaults --protocol=socket -S "$SOCK" -u "$ME" "$@"; }

if ! mariadb-admin --no-defaults --protocol=socket -S "$SOCK" -u "$ME" ping >/dev/null 2>&1; then
    mkdir -p "$DIR"
    if [ ! -d "$DIR/data/mysql" ]; then
        mariadb-install-db --no-defaults --datadir="$DIR/data" --user="$ME" \
            --auth-root-authentication-method=socket --skip-test-db >"$DIR/install.log" 2>&1
    fi
    # lower_case_table_names=1: the queries spell one table in several cases (Charges / charges, Checks / checks).
    nohup setsid mariadbd --no-defaults --user="$ME" --datadir="$DIR/data" --socket="$SOCK" \
        --pid-file="$DIR/mariadb.pid" --log-error="$DIR/error.log" \
        --bind-address=127.0.0.1 --port="$PORT" --lower-case-table-names=1 \
        --skip-name-resolve >/dev/null 2>&1 </dev/null &
fi

for _ in $(seq 1 60); do
    mariadb-admin --no-defaults --protocol=socket -S "$SOCK" -u "$ME" ping >/dev/null 2>&1 && break
    sleep 1
done
if ! mariadb-admin --no-defaults --protocol=socket -S "$SOCK" -u "$ME" ping >/dev/null 2>&1; then
    echo "MariaDB did not start; see $DIR/error.log" >&2
    exit 1
fi

client <<SQL
CREATE DATABASE IF NOT EXISTS \`$DB\`;
CREATE USER IF NOT EXISTS '$DB_USER'@'127.0.0.1' IDENTIFIED BY '$DB_PASSWORD';
ALTER USER '$DB_USER'@'127.0.0.1' IDENTIFIED BY '$DB_PASSWORD';
GRANT ALL PRIVILEGES ON \`$DB\`.* TO '$DB_USER'@'127.0.0.1';
FLUSH PRIVILEGES;
SQL
client "$DB" <"$SCHEMA"

# Wait until the server answers over TCP with the new user, as the tests will connect.
for _ in $(seq 1 30); do
    mariadb --no-defaults -h 127.0.0.1 -P "$PORT" -u "$DB_USER" -p"$DB_PASSWORD" "$DB" -e "SELECT 1" >/dev/null 2>&1 && break
    sleep 1
done
mariadb --no-defaults -h 127.0.0.1 -P "$PORT" -u "$DB_USER" -p"$DB_PASSWORD" "$DB" -e "SELECT 1" >/dev/null
echo "Server=127.0.0.1;Port=$PORT;Database=$DB;User ID=$DB_USER;Password=$DB_PASSWORD"
