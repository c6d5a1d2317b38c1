#!/usr/bin/env bash
# Serves the databases the code names on this machine: its hosts on loopback addresses, a MariaDB
# server with lower_case_table_names=1, the accounts its connection strings carry, and the master
# and school databases loaded from db/*.sql. Safe to run again.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)

grep -q ' db.example' /etc/hosts || echo '127.0.0.1 db.example dbserver.example servidor.example' >> /etc/hosts
grep -q ' dbhost.example' /etc/hosts || echo '127.0.0.2 dbhost.example' >> /etc/hosts

cat > /etc/mysql/mariadb.conf.d/99-talnevio.cnf <<'CNF'
[mysqld]
lower_case_table_names = 1
bind-address = 127.0.0.1,127.0.0.2
skip-name-resolve
max_allowed_packet = 1G
CNF

if ! mariadb -e 'select 1' >/dev/null 2>&1; then
  mkdir -p /run/mysqld && chown mysql:mysql /run/mysqld
  [ -d /var/lib/mysql/mysql ] || mariadb-install-db --user=mysql >/dev/null
  (mariadbd --user=mysql >/var/log/talnevio-mariadb.log 2>&1 &)
  for _ in $(seq 1 60); do mariadb -e 'select 1' >/dev/null 2>&1 && break; sleep 1; done
fi

mariadb <<'SQL'
-- app_user carries one password for main_db (db.example) and another for central_db (dbhost.example);
-- a loopback client always comes from 127.0.0.1 here, so the one account takes either password.
CREATE USER IF NOT EXISTS 'app_user'@'127.0.0.1' IDENTIFIED VIA mysql_native_password USING PASSWORD('<password>')
  OR mysql_native_password USING PASSWORD('PASSWORD_PLACEHOLDER');
CREATE USER IF NOT EXISTS 'client'@'127.0.0.1' IDENTIFIED BY '<password>';
CREATE USER IF NOT EXISTS 'dbuser'@'127.0.0.1' IDENTIFIED BY 'YOUR_DB_PASSWORD';
CREATE USER IF NOT EXISTS 'admin'@'127.0.0.1' IDENTIFIED BY 'admin';
GRANT ALL ON *.* TO 'app_user'@'127.0.0.1', 'client'@'127.0.0.1', 'dbuser'@'127.0.0.1';
GRANT ALL ON *.* TO 'admin'@'127.0.0.1' WITH GRANT OPTION;
SQL

for master in main_db central_db; do
  mariadb -e "CREATE DATABASE IF NOT EXISTS $master"
  mariadb "$master" < "$here/master.sql"
done
# ConexionDB.46 reads main_db's Clientes under the name galrilor_main.Clientes.
mariadb -e "CREATE DATABASE IF NOT EXISTS galrilor_main; CREATE OR REPLACE VIEW galrilor_main.Clientes AS SELECT * FROM main_db.Clientes"
for school in TalnevioDB8 lectorop_db42; do
  mariadb -e "CREATE DATABASE IF NOT EXISTS $school"
  mariadb "$school" < "$here/school.sql"
done
echo "databases ready"
