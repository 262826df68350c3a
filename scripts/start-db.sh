#!/usr/bin/env bash
# Starts a private MariaDB server on 127.0.0.1 for the tests and the example, and loads src/schema.sql
# into the database "pos". Installs Debian's mariadb-server first where mariadbd is missing.
set -euo pipefail
export PATH="/usr/sbin:$PATH"
cd "$(dirname "$0")/.."
DIR="${DB_DIR:-/tmp/reportbynewgroup-db}"
PORT="${DB_PORT:-3307}"
if ! command -v mariadbd >/dev/null; then
  apt-get update -q && DEBIAN_FRONTEND=noninteractive apt-get install -y -q mariadb-server
fi
mkdir -p "$DIR"
cat > "$DIR/my.cnf" <<CNF
[client]
socket=$DIR/mysqld.sock
[mysqld]
user=mysql
datadir=$DIR/data
socket=$DIR/mysqld.sock
pid-file=$DIR/mysqld.pid
port=$PORT
bind-address=127.0.0.1
lower_case_table_names=1
CNF
if [ ! -d "$DIR/data/mysql" ]; then
  chown mysql: "$DIR"
  mariadb-install-db --defaults-file="$DIR/my.cnf" --auth-root-authentication-method=normal >"$DIR/install.log"
fi
if ! mariadb-admin --defaults-file="$DIR/my.cnf" -uroot ping >/dev/null 2>&1; then
  mariadbd --defaults-file="$DIR/my.cnf" >"$DIR/server.log" 2>&1 &
  for _ in $(seq 60); do
    mariadb-admin --defaults-file="$DIR/my.cnf" -uroot ping >/dev/null 2>&1 && break
    sleep 1
  done
fi
mariadb --defaults-file="$DIR/my.cnf" -uroot -e "CREATE DATABASE IF NOT EXISTS pos"
mariadb --defaults-file="$DIR/my.cnf" -uroot pos < src/schema.sql
echo "MariaDB is up on 127.0.0.1:$PORT, database pos"
