#!/usr/bin/env bash
# Sets up what the program and its tests need here, as root, and may be run again:
# Mono, Xvfb and MariaDB (standing in for the customer's SQL Server) with the database
# and the user sa, and the report server stand-in in stubs/socket-server (its lines go to
# stubs/socket-server/server.log).
set -e
here=$(cd "$(dirname "$0")" && pwd)
if ! command -v mono >/dev/null || ! command -v xvfb-run >/dev/null || ! command -v mysqld_safe >/dev/null; then
    apt-get update
    DEBIAN_FRONTEND=noninteractive apt-get install -y mono-complete xvfb mariadb-server
fi
if ! mariadb -e 'SELECT 1' >/dev/null 2>&1; then
    (mysqld_safe >/dev/null 2>&1 &)
    for i in $(seq 60); do mariadb -e 'SELECT 1' >/dev/null 2>&1 && break; sleep 1; done
fi
mariadb <<'SQL'
CREATE DATABASE IF NOT EXISTS cash;
CREATE USER IF NOT EXISTS 'sa'@'localhost' IDENTIFIED BY 'secret';
CREATE USER IF NOT EXISTS 'sa'@'127.0.0.1' IDENTIFIED BY 'secret';
GRANT ALL ON cash.* TO 'sa'@'localhost';
GRANT ALL ON cash.* TO 'sa'@'127.0.0.1';
SQL
mariadb cash -e "SELECT 1 FROM cash_report LIMIT 1" >/dev/null 2>&1 || mariadb cash < "$here/../001_cashreport/sql/cash_report.sql"
cd "$here/socket-server"
npm ci --no-audit --no-fund >/dev/null
if ! (exec 3<>/dev/tcp/127.0.0.1/"${PORT:-3000}") 2>/dev/null; then
    (setsid node server.js >> server.log 2>&1 &)
    for i in $(seq 30); do (exec 3<>/dev/tcp/127.0.0.1/"${PORT:-3000}") 2>/dev/null && break; sleep 1; done
fi
