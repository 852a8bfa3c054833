#!/usr/bin/env bash
# Installs and starts what the tests need (Mono, MariaDB, Firebird), builds the library and runs
# all tests. Settings (with defaults for this machine) are read by the tests too.
set -euo pipefail
cd "$(dirname "$0")"

: "${WRDB_MYSQL_DATABASE:=wrdbtest}" "${WRDB_MYSQL_USER:=wrdb}" "${WRDB_MYSQL_PASSWORD:=wrdbpass}"
: "${WRDB_FIREBIRD_DATABASE:=/var/lib/firebird/3.0/data/wrdbtest.fdb}" "${WRDB_FIREBIRD_PASSWORD:=masterkey}"
export WRDB_MYSQL_DATABASE WRDB_MYSQL_USER WRDB_MYSQL_PASSWORD WRDB_FIREBIRD_DATABASE WRDB_FIREBIRD_PASSWORD

packages="mono-devel libmono-sqlite4.0-cil mariadb-server firebird3.0-server firebird3.0-utils"
if ! dpkg -s $packages >/dev/null 2>&1; then
  apt-get update -q
  DEBIAN_FRONTEND=noninteractive apt-get install -y -q $packages
fi

# MariaDB: table names compared without case, as MySQL on Windows does, then a new test
# database and a user with a password.
printf '[mysqld]\nlower_case_table_names = 1\n' > /etc/mysql/mariadb.conf.d/60-wrdb.cnf
pgrep -x mariadbd >/dev/null && [ "$(mysql -uroot -Nse 'SELECT @@lower_case_table_names')" = 1 ] ||
  service mariadb restart
mysql -uroot -e "DROP DATABASE IF EXISTS \`$WRDB_MYSQL_DATABASE\`; CREATE DATABASE \`$WRDB_MYSQL_DATABASE\`;
  CREATE USER IF NOT EXISTS '$WRDB_MYSQL_USER'@'localhost' IDENTIFIED BY '$WRDB_MYSQL_PASSWORD';
  GRANT ALL ON \`$WRDB_MYSQL_DATABASE\`.* TO '$WRDB_MYSQL_USER'@'localhost';"

# Firebird: the SYSDBA password is set in the security database while the server is down, then
# the server's own tool creates a new test database.
fbsys=$(dirname "$(readlink -f /usr/lib/*/libfbclient.so.2)")
service firebird3.0 stop >/dev/null 2>&1 || true
echo "CREATE OR ALTER USER SYSDBA PASSWORD '$WRDB_FIREBIRD_PASSWORD' USING PLUGIN Srp; COMMIT;" |
  isql-fb -q -user SYSDBA /var/lib/firebird/3.0/system/security3.fdb
chown firebird:firebird /var/lib/firebird/3.0/system/security3.fdb
rm -f "$WRDB_FIREBIRD_DATABASE"
service firebird3.0 start
sleep 1
echo "CREATE DATABASE 'localhost:$WRDB_FIREBIRD_DATABASE' USER 'SYSDBA' PASSWORD '$WRDB_FIREBIRD_PASSWORD';" | isql-fb -q
# Embedded mode: FirebirdClient loads the client library as fbembed.
ln -sf libfbclient.so.2 $fbsys/libfbembed.so

dotnet build tests
# The six files that clsDBFirebird requires beside the library: Linux Firebird under the Windows
# names, and empty ICU placeholders, which Linux Firebird does not need.
out=tests/bin/Debug/net48
ln -sf $fbsys/libfbclient.so.2 $out/fbembed.dll
cp $fbsys/firebird/3.0/firebird.conf $fbsys/firebird/3.0/firebird.msg $out/
for f in icudt30.dll icuin30.dll icuuc30.dll; do : > $out/$f; done

MONO_IOMAP=all dotnet test tests --no-build
