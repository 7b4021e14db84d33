#!/usr/bin/env bash
# SQL Server stand-in (stub): makes the Kerberos realm that stands in for the Windows domain where it
# is missing (kerberos/, its database and the stand-in's keytab in /tmp/sqlserver-standin-kerberos)
# and starts its KDC, starts PostgreSQL where it is not running, then the stand-in in the background
# (log in /tmp/sqlserver-standin.log). Arguments go to the stand-in: [address [port]].
set -e
here=$(cd "$(dirname "$0")" && pwd)
realm=/tmp/sqlserver-standin-kerberos
export KRB5_CONFIG="$here/kerberos/krb5.conf" KRB5_KDC_PROFILE="$here/kerberos/kdc.conf"
if [ ! -e "$realm/standin.keytab" ]; then
  mkdir -p "$realm"
  [ -e "$realm/principal" ] || kdb5_util create -s -r SEARCH.TEST -P "$(head -c 24 /dev/urandom | base64)" > /dev/null
  kadmin.local getprinc MSSQLSvc/localhost > /dev/null 2>&1 || kadmin.local addprinc -randkey MSSQLSvc/localhost > /dev/null 2>&1
  kadmin.local ktadd -k "$realm/standin.keytab" MSSQLSvc/localhost > /dev/null
fi
kill -0 "$(cat "$realm/kdc.pid" 2> /dev/null)" 2> /dev/null || krb5kdc -P "$realm/kdc.pid"
if (exec 3<> "/dev/tcp/${1:-127.0.0.1}/${2:-1433}") 2> /dev/null; then
  echo "something already listens on ${1:-127.0.0.1}:${2:-1433}"
  exit 0
fi
if ! pg_isready -q -h "${PGHOST:-127.0.0.1}" -p "${PGPORT:-5432}"; then
  pg_ctlcluster "$(ls /etc/postgresql | sort -V | tail -n 1)" main start
  until pg_isready -q -h "${PGHOST:-127.0.0.1}" -p "${PGPORT:-5432}"; do sleep 1; done
fi
# The stand-in's own PostgreSQL login, for Windows logins: it takes on the role of the login's name.
runuser -u postgres -- psql -q <<'SQL'
SELECT 'CREATE ROLE sqlserver_standin LOGIN PASSWORD ''sqlserver_standin''' WHERE NOT EXISTS (SELECT FROM pg_roles WHERE rolname = 'sqlserver_standin')\gexec
SQL
dotnet build -nologo -v q "$here/SqlServerStandIn" -o "$here/SqlServerStandIn/bin/out" > /dev/null
PGUSER=sqlserver_standin PGPASSWORD=sqlserver_standin KRB5_KTNAME="$realm/standin.keytab" \
  nohup dotnet "$here/SqlServerStandIn/bin/out/SqlServerStandIn.dll" "$@" > /tmp/sqlserver-standin.log 2>&1 &
for i in $(seq 30); do
  grep -q listening /tmp/sqlserver-standin.log && exit 0
  kill -0 $! 2> /dev/null || break
  sleep 1
done
cat /tmp/sqlserver-standin.log
exit 1
