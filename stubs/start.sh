#!/usr/bin/env bash
# Starts the stand-ins of stubs/, runs the command given with the environment that the program
# needs, then stops them:
#  - the Windows login: a local Kerberos realm from Debian's krb5-kdc, krb5-admin-server and
#    krb5-user, with its KDC on 127.0.0.1:60088 (krb5.conf, kdc.conf), a ticket for this user in a
#    ticket cache of its own, and the service principals that SqlClient asks a ticket for;
#  - SQL Server: stubs/SqlServer, the SQLEXPRESS instance on 127.0.0.1, TCP port SQLSERVER_PORT
#    (default 14330), found through the SQL Server Browser's UDP port 1434, with the SQL login sa
#    whose password is SQLSERVER_SA_PASSWORD (default stand-in-sa).
# Usage: stubs/start.sh COMMAND [ARGS...]
set -euo pipefail
stubs=$(cd "$(dirname "$0")" && pwd)
run=/tmp/setupdatabase-krb5
port=${SQLSERVER_PORT:-14330}
export SQLSERVER_SA_PASSWORD=${SQLSERVER_SA_PASSWORD:-stand-in-sa}
export KRB5_CONFIG=$stubs/krb5.conf KRB5_KDC_PROFILE=$stubs/kdc.conf KRB5CCNAME=FILE:$run/ccache MONO_IOMAP=all

dotnet build "$stubs/SqlServer" -c Release -v q -nologo >/dev/null
rm -rf "$run" && mkdir -p "$run"
kdb5_util create -s -r SETUPDATABASE.TEST -P stand-in-master-key >/dev/null
for principal in "$(id -un)" MSSQLSvc/localhost:sqlexpress "MSSQLSvc/localhost:$port"; do
    kadmin.local -q "addprinc -randkey $principal" >/dev/null 2>&1
done
kadmin.local -q "ktadd -k $run/user.keytab $(id -un)" >/dev/null 2>&1
krb5kdc -n & kdc=$!
mono "$stubs/SqlServer/bin/Release/net48/SqlServerStandIn.exe" "$port" & sqlserver=$!
trap 'kill $kdc $sqlserver 2>/dev/null' EXIT
for try in $(seq 50); do
    kinit -k -t "$run/user.keytab" "$(id -un)" 2>/dev/null && (: </dev/tcp/127.0.0.1/"$port") 2>/dev/null && break
    sleep 0.2
done
"$@"
