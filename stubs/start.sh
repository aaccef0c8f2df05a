#!/usr/bin/env bash
# Stand-in for the Oracle database: starts MariaDB in its Oracle mode on 127.0.0.1:3307 with its
# own data folder (stubs/data), creating the folder and the schema the first time. Does nothing
# where the database already runs. Then builds and starts the stand-in for the map service's
# place suggestion (stubs/MapService) on 127.0.0.1:8078, where it doesn't run yet.
set -e
cd "$(dirname "$0")"
data=$PWD/data
sock=/tmp/ctms-db.sock
if ! mariadb-admin --socket=$sock -uroot ping >/dev/null 2>&1; then
    [ -d "$data/mysql" ] || mariadb-install-db --no-defaults --user=root --datadir="$data" --lower-case-table-names=1 >/dev/null
    setsid nohup mariadbd --no-defaults --user=root --datadir="$data" --socket=$sock --bind-address=127.0.0.1 --port=3307 \
        --skip-name-resolve --sql-mode=ORACLE --lower-case-table-names=1 --character-set-server=utf8mb4 \
        --collation-server=utf8mb4_bin --log-error="$data/error.log" >/dev/null 2>&1 < /dev/null &
    for i in $(seq 60); do mariadb-admin --socket=$sock -uroot ping >/dev/null 2>&1 && break; sleep 1; done
fi
if ! mariadb --socket=$sock -uroot -e "USE ctms" 2>/dev/null; then
    mariadb --socket=$sock -uroot -e "CREATE DATABASE ctms; CREATE USER IF NOT EXISTS ctms IDENTIFIED BY 'ctms'; GRANT ALL ON ctms.* TO ctms;"
    cat ../src/schema.sql oracle.sql | mariadb --socket=$sock -uroot --default-character-set=utf8mb4 ctms
fi
if ! (exec 3<>/dev/tcp/127.0.0.1/8078) 2>/dev/null; then
    dotnet build MapService -nologo -v q >/dev/null
    setsid nohup mono MapService/bin/Debug/net48/MapService.exe http://127.0.0.1:8078/ >/dev/null 2>&1 < /dev/null &
    for i in $(seq 30); do (exec 3<>/dev/tcp/127.0.0.1/8078) 2>/dev/null && break; sleep 1; done
fi
