#!/usr/bin/env bash
# Starts MariaDB on 127.0.0.1:3306 (own datadir under /tmp) unless one answers there already,
# then loads pollerLink's schema and sets up root with the password Poller's connection string names.
set -euo pipefail
cd "$(dirname "$0")/.."
dir=/tmp/poller-mariadb
pass=YOUR_PASSWORD
sql() { mariadb --no-defaults -h127.0.0.1 -P3306 -uroot -p"$pass" "$@" 2>/dev/null || mariadb --no-defaults -S "$dir/mysqld.sock" -uroot "$@"; }
if ! mariadb-admin --no-defaults -h127.0.0.1 -P3306 ping >/dev/null 2>&1; then
  mkdir -p "$dir"; [ -d "$dir/data/mysql" ] || mariadb-install-db --no-defaults --user=root --datadir="$dir/data" --auth-root-authentication-method=socket >"$dir.log" 2>&1 || { cat "$dir.log"; exit 1; }
  mariadbd --no-defaults --user=root --datadir="$dir/data" --socket="$dir/mysqld.sock" --pid-file="$dir/mysqld.pid" \
    --bind-address=127.0.0.1 --port=3306 --log-error="$dir/error.log" >/dev/null 2>&1 &
  for _ in $(seq 60); do mariadb-admin --no-defaults -h127.0.0.1 -P3306 ping >/dev/null 2>&1 && break; sleep 0.5; done
fi
sql < pollerLink/poller.sql
sql -e "ALTER USER root@localhost IDENTIFIED VIA unix_socket OR mysql_native_password USING PASSWORD('$pass');
CREATE USER IF NOT EXISTS root@'127.0.0.1' IDENTIFIED BY '$pass'; GRANT ALL ON *.* TO root@'127.0.0.1' WITH GRANT OPTION;"
echo "MariaDB up on 127.0.0.1:3306 with database poller"
