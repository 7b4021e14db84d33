#!/usr/bin/env bash
# SQL Server stand-in (stub): windows-login.sh NAME PASSWORD makes the Windows login NAME (a principal
# of the realm that stands in for the Windows domain, where missing), lets the stand-in's PostgreSQL
# login take on role NAME, and signs in as NAME (kinit), so that Windows Authentication uses it.
set -euo pipefail
here=$(cd "$(dirname "$0")" && pwd)
export KRB5_CONFIG="$here/kerberos/krb5.conf" KRB5_KDC_PROFILE="$here/kerberos/kdc.conf"
kadmin.local getprinc "$1" > /dev/null 2>&1 || kadmin.local addprinc -pw "$2" "$1" > /dev/null 2>&1
runuser -u postgres -- psql -q -v ON_ERROR_STOP=1 -v name="$1" <<'SQL'
SET client_min_messages = warning;
GRANT :"name" TO sqlserver_standin;
SQL
kinit "$1" <<< "$2" > /dev/null
