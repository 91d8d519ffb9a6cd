#!/usr/bin/env bash
# Stops the MariaDB that before-tests.sh started and removes its temp datadir.
cd "$(dirname "$0")"
[ -f .mariadb-dir ] || exit 0
data=$(cat .mariadb-dir)
[ -f "$data/pid" ] && kill "$(cat "$data/pid")" && while kill -0 "$(cat "$data/pid" 2>/dev/null)" 2>/dev/null; do sleep 0.2; done
rm -rf "$data" .mariadb-dir bin/Debug/mariadb.server
