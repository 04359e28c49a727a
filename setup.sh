#!/usr/bin/env bash
# Once per machine, safe to run again: Mono, its service host and MariaDB, started, with the
# etiquetas database, its user and the schema loaded.
set -euo pipefail
cd "$(dirname "$0")"
paquetes="mono-complete mono-4.0-service mariadb-server"
if ! dpkg -s $paquetes >/dev/null 2>&1; then
    apt-get update
    DEBIAN_FRONTEND=noninteractive apt-get install -y $paquetes
fi
if ! mysqladmin ping >/dev/null 2>&1; then
    service mariadb start
fi
mysql -e "CREATE USER IF NOT EXISTS 'etiquetas'@'localhost' IDENTIFIED BY 'etiquetas'"
# etiquetas is the service's; etiquetas_pruebas is emptied by the tests.
for base in etiquetas etiquetas_pruebas; do
    mysql -e "CREATE DATABASE IF NOT EXISTS $base; GRANT ALL ON $base.* TO 'etiquetas'@'localhost'"
    mysql $base < src/Etiquetas.sql
done
