#!/usr/bin/env bash
# Stops the MariaDB that before-tests.sh started and removes its temp datadir.
cd "$(dirname "$0")"
[ -f bin/Debug/mariadb.dir ] || exit 0
data=$(cat bin/Debug/mariadb.dir)
pid=$(cat "$data/pid" 2>/dev/null) && kill "$pid" && while kill -0 "$pid" 2>/dev/null; do sleep 0.2; done
rm -rf "$data" bin/Debug/mariadb.dir bin/Debug/mariadb.server
