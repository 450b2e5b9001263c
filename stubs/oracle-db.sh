#!/bin/bash
# Stand-in for the Oracle server: MariaDB with sql_mode=ORACLE on 127.0.0.1:3306, its data in
# /tmp/wtms-db. The first start creates database and user wtms (password wtms), as src/ora.txt
# names them, and loads src/schema.sql. Run as root.
set -e
dir=/tmp/wtms-db
sock=$dir.sock
mariadb-admin --socket=$sock ping >/dev/null 2>&1 && exit 0
new=0
[ -d $dir ] || { mariadb-install-db --user=root --datadir=$dir >/dev/null; new=1; }
mariadbd --user=root --datadir=$dir --socket=$sock --port=3306 --bind-address=127.0.0.1 --sql-mode=ORACLE >$dir.log 2>&1 &
for i in $(seq 60); do mariadb-admin --socket=$sock ping >/dev/null 2>&1 && break; sleep 1; done
[ $new = 1 ] || exit 0
mariadb --socket=$sock -e "CREATE DATABASE wtms; CREATE USER wtms@'127.0.0.1' IDENTIFIED BY 'wtms'; GRANT ALL ON wtms.* TO wtms@'127.0.0.1';"
mariadb --socket=$sock wtms < "$(dirname "$0")/../src/schema.sql"
