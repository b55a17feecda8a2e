#!/bin/bash
# Starts MariaDB and creates the call database, its user and its tables (Lansaro_Componentes/schema.sql).
set -euo pipefail
cd "$(dirname "$0")/.."
service mariadb start > /dev/null || service mariadb status > /dev/null
mariadb -e "CREATE DATABASE IF NOT EXISTS lansaro;
  CREATE USER IF NOT EXISTS 'lansaro'@'localhost' IDENTIFIED BY 'lansaro';
  GRANT ALL ON lansaro.* TO 'lansaro'@'localhost';"
mariadb lansaro < Lansaro_Componentes/schema.sql
