#!/bin/bash
# Installs what is missing (Debian's packages), starts the local PostgreSQL with the store and replica
# databases of stubs/db, and builds. Then "test" runs the tests under Xvfb, and "start" runs the
# monitoring API's receiver and the program (under Xvfb when there is no display).
set -e
cd "$(dirname "$0")/.."
pkgs=""
command -v mono >/dev/null || pkgs="$pkgs mono-complete"
command -v xvfb-run >/dev/null || pkgs="$pkgs xvfb xauth"
command -v pg_ctlcluster >/dev/null || pkgs="$pkgs postgresql"
command -v msgfmt >/dev/null || pkgs="$pkgs gettext"
command -v locale-gen >/dev/null || pkgs="$pkgs locales"
if [ -n "$pkgs" ]; then apt-get update && DEBIAN_FRONTEND=noninteractive apt-get install -y $pkgs; fi
locale -a | grep -qi '^pt_BR.utf8' || { echo 'pt_BR.UTF-8 UTF-8' >> /etc/locale.gen; locale-gen; }
ver=$(ls /usr/lib/postgresql | sort -n | tail -1)
mo=/usr/share/locale/pt_BR/LC_MESSAGES/postgres-$ver.mo
[ -f "$mo" ] || { mkdir -p "$(dirname "$mo")"; msgfmt -o "$mo" stubs/db/postgres-pt_BR.po; }
pg_lsclusters -h | grep -q online || pg_ctlcluster "$ver" main start
sql() { runuser -u postgres -- psql -v ON_ERROR_STOP=1 -qAt "$@"; }
senha=$(sed -n 's/^CS_SENHA=//p' src/csReplication.ini | tr -d '\r')
sql -c "ALTER SYSTEM SET lc_messages = 'pt_BR.UTF-8'" -c "ALTER SYSTEM SET datestyle = 'ISO, DMY'" -c "SELECT pg_reload_conf()" >/dev/null
sql -c "ALTER ROLE postgres PASSWORD '$senha'"
[ -n "$(sql -c "SELECT 1 FROM pg_roles WHERE rolname = 'maxrpl'")" ] || sql -c "CREATE ROLE maxrpl LOGIN"
sql -c "ALTER ROLE maxrpl PASSWORD '$senha'"
for db in cs_cardapio:postgres cs_replica:maxrpl; do
  if [ -z "$(sql -c "SELECT 1 FROM pg_database WHERE datname = '${db%:*}'")" ]; then
    sql -c "CREATE DATABASE ${db%:*} OWNER ${db#*:} ENCODING 'UTF8' TEMPLATE template0"
    sql -d "${db%:*}" -c "SET ROLE ${db#*:}" -f stubs/db/schema.sql
  fi
done
dotnet build csReplication.slnx
case "$1" in
  test)
    xvfb-run -a -s "-ac -screen 0 1280x1024x24" mono "$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" \
      tests/bin/Debug/net48/csReplication.Tests.dll -parallel none ;;
  start)
    mono stubs/ApiReceiver/bin/Debug/net48/ApiReceiver.exe "$(sed -n 's/^API_REPLICACAO=//p' src/csReplication.ini | tr -d '\r')" &
    cd src/bin/Debug/net48
    if [ -n "$DISPLAY" ]; then mono csReplication.exe; else xvfb-run -a -s "-ac -screen 0 1280x1024x24" mono csReplication.exe; fi
    kill %1 ;;
esac
