#!/usr/bin/env bash
# Starts a private MariaDB on 127.0.0.1 (a free port, a temp datadir, grant tables skipped) for
# the MySqlConduit tests (old mode NO_NULL_COLLATION_IDS: MySql.Data fails on the NULL collation ids
# of MariaDB 10.10+), creates their database and writes "host port database" into
# bin/Debug/mariadb.server, where the tests read it. after-tests.sh stops it.
set -eu
cd "$(dirname "$0")"
data=$(mktemp -d /tmp/mysqlconduit-tests.XXXXXX)
port=$(python3 -c 'import socket; s=socket.socket(); s.bind(("127.0.0.1", 0)); print(s.getsockname()[1])')
mkdir -p bin/Debug && echo "$data" > bin/Debug/mariadb.dir
mariadb-install-db --no-defaults --user="$(id -un)" --datadir="$data/db" >"$data/install.log" 2>&1
mariadbd --no-defaults --user="$(id -un)" --datadir="$data/db" --socket="$data/sock" --pid-file="$data/pid" \
  --port="$port" --bind-address=127.0.0.1 --skip-grant-tables --old-mode=UTF8_IS_UTF8MB3,NO_NULL_COLLATION_IDS >"$data/server.log" 2>&1 &
for _ in $(seq 1 60); do
  mariadb-admin --no-defaults --socket="$data/sock" ping >/dev/null 2>&1 && break
  sleep 0.5
done
mariadb --no-defaults --socket="$data/sock" -e "CREATE DATABASE MySqlConduitTests"
echo "127.0.0.1 $port MySqlConduitTests" > bin/Debug/mariadb.server
