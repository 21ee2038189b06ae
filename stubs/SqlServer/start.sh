#!/usr/bin/env bash
# Starts what stands in for SQL Server here: MariaDB (if it is not running), the database
# rd083bd02 from src/schema.sql (if it is missing), and the TDS stand-in on 127.0.0.1:8058 in the
# background (if nothing listens there yet). Its MariaDB user is its own: tds_standin.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
port=8058 user=tds_standin password=tds_standin
listens() { (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null; }
if ! mariadb-admin ping >/dev/null 2>&1; then
  service mariadb start >/dev/null
fi
if ! mariadb -e "USE rd083bd02" 2>/dev/null; then
  mariadb -e "CREATE DATABASE rd083bd02"
  mariadb rd083bd02 < "$here/../../src/schema.sql"
fi
mariadb -e "CREATE USER IF NOT EXISTS '$user'@'127.0.0.1' IDENTIFIED BY '$password';
  GRANT ALL ON rd083bd02.* TO '$user'@'127.0.0.1'"
if ! listens "$port"; then
  dotnet build "$here/SqlServer.vbproj" -nologo -v q >/dev/null
  nohup mono "$here/bin/Debug/net48/SqlServer.exe" "$port" "$user" "$password" > /tmp/sqlserver-standin.log 2>&1 &
  for _ in $(seq 50); do listens "$port" && break; sleep 0.2; done
  listens "$port" || { cat /tmp/sqlserver-standin.log >&2; exit 1; }
fi
