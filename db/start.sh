#!/usr/bin/env bash
# Starts the project's own MariaDB on 127.0.0.1 and loads src/schema.sql. Running it twice does no harm.
set -euo pipefail
root=$(cd "$(dirname "$0")/.." && pwd)
port=3307
data=$root/.db
sock=$data/mysqld.sock

if ! command -v mariadbd >/dev/null; then
  apt-get update -q
  DEBIAN_FRONTEND=noninteractive apt-get install -y -q mariadb-server
fi
if [ ! -d "$data/mysql" ]; then
  mkdir -p "$data"
  mariadb-install-db --user=root --datadir="$data" >"$data/install.log"
fi
if ! mariadb-admin --socket="$sock" ping >/dev/null 2>&1; then
  (mariadbd --user=root --datadir="$data" --socket="$sock" --port="$port" --bind-address=127.0.0.1 \
     --lower-case-table-names=1 --character-set-server=utf8mb4 --pid-file="$data/mysqld.pid" \
     >"$data/server.log" 2>&1 &)
  for _ in $(seq 60); do mariadb-admin --socket="$sock" ping >/dev/null 2>&1 && break; sleep 1; done
fi
mariadb --socket="$sock" -e "CREATE DATABASE IF NOT EXISTS clspromotions CHARACTER SET utf8mb4;
  CREATE USER IF NOT EXISTS 'pos'@'localhost' IDENTIFIED BY 'pos';
  GRANT ALL ON clspromotions.* TO 'pos'@'localhost';"
mariadb --socket="$sock" clspromotions <"$root/src/schema.sql"
echo "MariaDB ready on 127.0.0.1:$port (database clspromotions)"
