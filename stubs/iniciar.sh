#!/usr/bin/env bash
# Starts what the library needs here in place of Microsoft SQL Server: a local MariaDB on
# loopback with the schema of db/ loaded, and stubs/ServidorSql, the stand-in that speaks SQL
# Server's protocol on 127.0.0.1:1433 and hands each statement to MariaDB. Installs from Debian's
# packages what is missing (run as root). `bash stubs/iniciar.sh stop` stops both.
set -euo pipefail
cd "$(dirname "$0")/.."
pid=stubs/ServidorSql/servidor.pid

if [ "${1:-}" = stop ]; then
  [ -f "$pid" ] && kill "$(cat "$pid")" 2>/dev/null || true
  rm -f "$pid"
  mariadb-admin shutdown 2>/dev/null || true
  exit 0
fi

faltan=()
command -v mariadbd >/dev/null || faltan+=(mariadb-server)
command -v mono >/dev/null || faltan+=(mono-complete)
command -v xvfb-run >/dev/null || faltan+=(xvfb)
command -v xauth >/dev/null || faltan+=(xauth)
if [ ${#faltan[@]} -gt 0 ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq "${faltan[@]}" >/dev/null
fi

if ! mariadb-admin ping >/dev/null 2>&1; then
  mkdir -p /run/mysqld && chown mysql:mysql /run/mysqld
  [ -d /var/lib/mysql/mysql ] || mariadb-install-db --user=mysql --datadir=/var/lib/mysql >/dev/null
  nohup mariadbd --user=mysql --bind-address=127.0.0.1 >/tmp/mariadb.log 2>&1 &
  for _ in $(seq 60); do mariadb-admin ping >/dev/null 2>&1 && break; sleep 1; done
fi
mariadb <<'SQL'
CREATE DATABASE IF NOT EXISTS escolar;
CREATE USER IF NOT EXISTS 'escolar'@'localhost' IDENTIFIED BY 'escolar';
CREATE USER IF NOT EXISTS 'escolar'@'127.0.0.1' IDENTIFIED BY 'escolar';
GRANT ALL ON escolar.* TO 'escolar'@'localhost', 'escolar'@'127.0.0.1';
SQL
mariadb escolar < db/esquema.sql

if [ -f "$pid" ] && kill "$(cat "$pid")" 2>/dev/null; then
  while kill -0 "$(cat "$pid")" 2>/dev/null; do sleep 0.2; done
fi
dotnet build stubs/ServidorSql -c Release -nologo -v q -o stubs/ServidorSql/salida >/dev/null
nohup dotnet stubs/ServidorSql/salida/ServidorSql.dll 1433 >/tmp/servidorsql.log 2>&1 &
echo $! > "$pid"
for _ in $(seq 60); do
  (exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null && exit 0
  sleep 1
done
echo "stubs/ServidorSql did not start: see /tmp/servidorsql.log" >&2
exit 1
