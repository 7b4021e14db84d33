#!/usr/bin/env bash
# SQL Server stand-in (stub): starts PostgreSQL where it is not running, then the stand-in in the
# background (log in /tmp/sqlserver-standin.log). Arguments go to the stand-in: [address [port]].
set -e
here=$(cd "$(dirname "$0")" && pwd)
if (exec 3<> "/dev/tcp/${1:-127.0.0.1}/${2:-1433}") 2> /dev/null; then
  echo "something already listens on ${1:-127.0.0.1}:${2:-1433}"
  exit 0
fi
if ! pg_isready -q -h "${PGHOST:-127.0.0.1}" -p "${PGPORT:-5432}"; then
  pg_ctlcluster "$(ls /etc/postgresql | sort -V | tail -n 1)" main start
  until pg_isready -q -h "${PGHOST:-127.0.0.1}" -p "${PGPORT:-5432}"; do sleep 1; done
fi
dotnet build -nologo -v q "$here/SqlServerStandIn" -o "$here/SqlServerStandIn/bin/out" > /dev/null
nohup dotnet "$here/SqlServerStandIn/bin/out/SqlServerStandIn.dll" "$@" > /tmp/sqlserver-standin.log 2>&1 &
for i in $(seq 30); do
  grep -q listening /tmp/sqlserver-standin.log && exit 0
  kill -0 $! 2> /dev/null || break
  sleep 1
done
cat /tmp/sqlserver-standin.log
exit 1
