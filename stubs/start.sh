#!/usr/bin/env bash
# Starts what the stand-ins need: installs MariaDB (for the Oracle stand-in) and Mono where missing,
# runs MariaDB on 127.0.0.1:3306 and makes database val (user val, password val) anew with
# stubs/oracle_functions.sql and src/schema.sql. It can run again; each run empties the database.
set -euo pipefail
cd "$(dirname "$0")/.."
need=()
command -v mariadbd >/dev/null || need+=(mariadb-server)
command -v mono >/dev/null || need+=(mono-devel)
[ -e /usr/lib/mono/4.5/I18N.CJK.dll ] || need+=(libmono-i18n4.0-all)
if [ ${#need[@]} -gt 0 ]; then
  export DEBIAN_FRONTEND=noninteractive
  apt-get update
  apt-get install -y --no-install-recommends "${need[@]}"
fi
if ! mariadb-admin ping --silent >/dev/null 2>&1; then
  mkdir -p /run/mysqld && chown mysql:mysql /run/mysqld
  [ -d /var/lib/mysql/mysql ] || mariadb-install-db --user=mysql >/dev/null
  nohup mariadbd --user=mysql --bind-address=127.0.0.1 --port=3306 >/tmp/mariadb.log 2>&1 &
  for _ in $(seq 60); do mariadb-admin ping --silent >/dev/null 2>&1 && break; sleep 1; done
fi
mariadb <<'SQL'
DROP DATABASE IF EXISTS val;
CREATE DATABASE val CHARACTER SET utf8mb4;
CREATE USER IF NOT EXISTS 'val'@'localhost' IDENTIFIED BY 'val';
GRANT ALL ON val.* TO 'val'@'localhost';
SQL
mariadb val < stubs/oracle_functions.sql
(echo "SET sql_mode = 'ORACLE';"; cat src/schema.sql) | mariadb val
