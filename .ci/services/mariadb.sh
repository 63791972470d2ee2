#!/usr/bin/env bash
# MariaDB for the panel's psa database: installed if missing, started on loopback without systemd.
# Creates database psa and user psa/psa@127.0.0.1, who may also create databases named psa_*
# (each test loads tests/psa.sql into a database of its own). Table names are case-insensitive,
# as on the panel's Windows server (the code names the same table as DatabaseServers and databaseservers).
set -euo pipefail

PORT=${PSA_DB_PORT:-3306}

if ! command -v mysqld_safe >/dev/null; then
    export DEBIAN_FRONTEND=noninteractive
    apt-get update && apt-get install -y mariadb-server
fi

# A server started by the package's own scripts lacks the settings above: stop it.
if [ "$(mysql -uroot -N -e 'SELECT @@lower_case_table_names' 2>/dev/null)" = 0 ]; then
    mysqladmin -uroot shutdown
fi

if ! mysqladmin -uroot status >/dev/null 2>&1; then
    mkdir -p /run/mysqld && chown mysql:mysql /run/mysqld
    mysqld_safe --bind-address=127.0.0.1 --port="$PORT" --lower-case-table-names=1 > /tmp/mysqld.log 2>&1 &
    for i in $(seq 1 60); do
        mysqladmin -uroot status >/dev/null 2>&1 && break
        sleep 1
    done
    mysqladmin -uroot status >/dev/null || { cat /tmp/mysqld.log; exit 1; }
fi

mysql -uroot <<'SQL'
CREATE DATABASE IF NOT EXISTS psa;
CREATE USER IF NOT EXISTS 'psa'@'127.0.0.1' IDENTIFIED BY 'psa';
GRANT ALL ON psa.* TO 'psa'@'127.0.0.1';
GRANT ALL ON `psa\_%`.* TO 'psa'@'127.0.0.1';
SQL
echo "MariaDB on 127.0.0.1:$PORT (database psa, user psa)"
