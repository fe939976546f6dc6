#!/usr/bin/env bash
# The one command that builds and passes the tests on a clean checkout: installs what the tests need (Debian
# packages, Azurite from npm), starts the hosts on 127.0.0.1 (MariaDB, Azurite, the SQL Server stand-in and
# stubs/Hosts), runs every test project of Alvinex.sln, and stops the hosts again.
set -euo pipefail
cd "$(dirname "$0")/.."

need=()
command -v curl >/dev/null || need+=(curl)
command -v mariadbd >/dev/null || need+=(mariadb-server)
[ -d /usr/share/fonts/truetype/liberation ] || need+=(fonts-liberation)
[ -d /usr/share/fonts/truetype/dejavu ] || need+=(fonts-dejavu-core)
[ -f /usr/share/zoneinfo/America/New_York ] || need+=(tzdata)
if [ ${#need[@]} -gt 0 ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq "${need[@]}" >/dev/null
fi

dotnet build Alvinex.sln -nologo -v q
bash scripts/start-mariadb.sh
trap 'bash scripts/start-standins.sh stop; mariadb-admin --no-defaults --protocol=socket -S "${RM_DB_DIR:-/tmp/rentmanager-mariadb}/mariadb.sock" -u "$(id -un)" shutdown || true' EXIT
bash scripts/start-standins.sh
dotnet test Alvinex.sln --no-build -nologo
