#!/usr/bin/env bash
# Prépare la machine pour la compilation, les tests et l'exemple (idempotent, en root) :
# paquets Debian, serveurs MariaDB et PostgreSQL, base et utilisateur obsatix / obsatix,
# catalogues SQL Server / HANA simulés et pilote HDBODBC de remplacement.
set -euo pipefail
cd "$(dirname "$0")"

PKGS="mono-runtime mono-devel libmono-system-windows-forms4.0-cil libmono-system-data4.0-cil
 libmono-system-web4.0-cil libmono-system-runtime-serialization-formatters-soap4.0-cil
 libmono-system-xml-linq4.0-cil xvfb xauth unixodbc odbc-mariadb odbc-postgresql mariadb-server postgresql"
missing=""
for p in $PKGS; do dpkg -s "$p" >/dev/null 2>&1 || missing="$missing $p"; done
if [ -n "$missing" ]; then
    export DEBIAN_FRONTEND=noninteractive
    apt-get update -q
    apt-get install -y -q --no-install-recommends $missing
fi

# MariaDB
if ! mysqladmin ping >/dev/null 2>&1; then
    mkdir -p /run/mysqld && chown mysql:mysql /run/mysqld
    (mysqld_safe >/dev/null 2>&1 &)
    for i in $(seq 60); do mysqladmin ping >/dev/null 2>&1 && break; sleep 1; done
fi
mysql -e "CREATE DATABASE IF NOT EXISTS obsatix;
 CREATE USER IF NOT EXISTS 'obsatix'@'localhost' IDENTIFIED BY 'obsatix';
 GRANT ALL ON obsatix.* TO 'obsatix'@'localhost';"

# PostgreSQL
PGVER=$(ls /usr/lib/postgresql | sort -n | tail -1)
if ! pg_lsclusters -h | grep -q online; then
    pg_lsclusters -h | grep -q . || pg_createcluster "$PGVER" main
    pg_ctlcluster "$PGVER" main start
fi
for i in $(seq 60); do su postgres -c "pg_isready -q" && break; sleep 1; done
su postgres -c "psql -qtAc \"SELECT 1 FROM pg_roles WHERE rolname='obsatix'\"" | grep -q 1 ||
    su postgres -c "psql -qc \"CREATE ROLE obsatix LOGIN PASSWORD 'obsatix'\""
su postgres -c "psql -qtAc \"SELECT 1 FROM pg_database WHERE datname='obsatix'\"" | grep -q 1 ||
    su postgres -c "createdb -O obsatix obsatix"
su postgres -c "psql -qc \"ALTER DATABASE obsatix SET DateStyle = 'ISO, DMY'\""

# Stand-ins : catalogues SQL Server / HANA (catalogs.sql) et pilote HDBODBC (hdbodbc.ini)
PGPASSWORD=obsatix PGOPTIONS='-c client_min_messages=warning' psql -h localhost -U obsatix -d obsatix -q -v ON_ERROR_STOP=1 -f catalogs.sql
odbcinst -q -d -n HDBODBC >/dev/null 2>&1 || odbcinst -i -d -f hdbodbc.ini >/dev/null

# Stand-in : géocodeur, proxy HTTP sur 127.0.0.1:${GEOCODER_PORT:-8089}
dotnet build geocoder -nologo -v q
if ! pgrep -f "geocoder.exe ${GEOCODER_PORT:-8089}" >/dev/null; then
    setsid nohup mono geocoder/bin/Debug/net48/geocoder.exe "${GEOCODER_PORT:-8089}" >/dev/null 2>&1 &
fi
