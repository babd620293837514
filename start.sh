#!/usr/bin/env bash
# Installs what is missing, builds, and (re)starts everything the service needs on this machine:
# PostgreSQL with the database, a local Kerberos realm, the SQL Server stand-in, then the web host.
set -euo pipefail
cd "$(dirname "$0")"
ROOT=$PWD
RUN=$ROOT/.run
INSTANCE=SQLEXPRESS
DATABASE=alderix
REALM=ALDERIX.LOCAL
mkdir -p "$RUN/tmp" "$RUN/krb5"

missing=
for c in mono fastcgi-mono-server4 nginx krb5kdc kadmin.local kinit pg_ctlcluster curl; do command -v $c >/dev/null || missing=1; done
if [ -n "$missing" ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mono-complete mono-fastcgi-server4 nginx-light \
    postgresql krb5-kdc krb5-admin-server krb5-user >/dev/null
fi

dotnet build src/AldeRix.vbproj -nologo -v q
dotnet build stubs/TdsServer/TdsServer.vbproj -nologo -v q -o "$RUN/tds"

# Stops what an earlier run started, by the pid file it left.
stop() { [ -f "$RUN/$1.pid" ] && kill "$(cat "$RUN/$1.pid")" 2>/dev/null || true; rm -f "$RUN/$1.pid"; sleep 1; }

# PostgreSQL, a role for this user and the service's database with the stand-in's T-SQL and the schema.
pg_ctlcluster 15 main status >/dev/null || pg_ctlcluster 15 main start
su postgres -c "psql -tAc \"SELECT 1 FROM pg_roles WHERE rolname='$(id -un)'\"" | grep -q 1 ||
  su postgres -c "createuser -s $(id -un)"
if createdb "$DATABASE" 2>/dev/null; then
  psql -q -v ON_ERROR_STOP=1 -d "$DATABASE" -f stubs/compat.sql -f src/App_Data/schema.sql
fi

# A local Kerberos realm: Integrated Security=SSPI asks GSSAPI for a ticket to MSSQLSvc/localhost:<instance>.
export KRB5_CONFIG=$RUN/krb5/krb5.conf KRB5_KDC_PROFILE=$RUN/krb5/kdc.conf KRB5CCNAME=FILE:$RUN/krb5/ccache
cat > "$KRB5_CONFIG" <<EOF
[libdefaults]
  default_realm = $REALM
  dns_canonicalize_hostname = false
  rdns = false
[realms]
  $REALM = {
    kdc = localhost:8888
  }
[domain_realm]
  localhost = $REALM
EOF
cat > "$KRB5_KDC_PROFILE" <<EOF
[kdcdefaults]
  kdc_ports = 8888
  kdc_tcp_ports = 8888
[realms]
  $REALM = {
    database_name = $RUN/krb5/principal
    key_stash_file = $RUN/krb5/stash
  }
[logging]
  kdc = FILE:$RUN/krb5/kdc.log
EOF
if [ ! -f "$RUN/krb5/stash" ]; then
  kdb5_util create -s -r "$REALM" -P "$(head -c 24 /dev/urandom | base64)" >/dev/null
  kadmin.local -q "addprinc -randkey $(id -un)" >/dev/null
  kadmin.local -q "addprinc -randkey MSSQLSvc/localhost:${INSTANCE,,}" >/dev/null
  kadmin.local -q "ktadd -k $RUN/krb5/user.keytab $(id -un)" >/dev/null
fi
stop krb5kdc
krb5kdc -P "$RUN/krb5kdc.pid"
sleep 1
kinit -k -t "$RUN/krb5/user.keytab" "$(id -un)"

# The SQL Server stand-in, then the web host: fastcgi-mono-server4 behind nginx.
stop tds
setsid "$RUN/tds/TdsServer" "$INSTANCE" 14330 "Host=/var/run/postgresql;Username=$(id -un)" >"$RUN/tds.log" 2>&1 &
echo $! >"$RUN/tds.pid"
stop fastcgi
setsid fastcgi-mono-server4 --socket=tcp:127.0.0.1:9000 --applications=/:"$ROOT/src" >"$RUN/fastcgi.log" 2>&1 &
echo $! >"$RUN/fastcgi.pid"
[ -f "$RUN/nginx.pid" ] && nginx -p "$RUN" -c "$ROOT/nginx.conf" -s stop 2>/dev/null || true; sleep 1
nginx -p "$RUN" -c "$ROOT/nginx.conf"

for i in $(seq 60); do
  curl -sf -o /dev/null "http://127.0.0.1:8080/DORMELIAWebProcess.asmx?WSDL" && break
  sleep 1
done
echo "Service: http://127.0.0.1:8080/DORMELIAWebProcess.asmx (SQL Server instance $INSTANCE, database $DATABASE)"
