#!/usr/bin/env bash
# Starts the LDAP stand-in: Debian's slapd with ad.schema and directory.ldif, in a scratch folder,
# on 127.0.0.1:PORT. Usage: start-slapd.sh PORT WORKDIR  (stop: kill $(cat WORKDIR/slapd.pid))
set -e
here="$(cd "$(dirname "$0")" && pwd)"; port="$1"; work="$2"
mkdir -p "$work/db"
cat > "$work/slapd.conf" <<CONF
include /etc/ldap/schema/core.schema
include /etc/ldap/schema/cosine.schema
include /etc/ldap/schema/inetorgperson.schema
include $here/ad.schema
pidfile $work/slapd.pid
modulepath /usr/lib/ldap
moduleload back_mdb
database mdb
suffix "dc=xpe,dc=test"
rootdn "cn=admin,dc=xpe,dc=test"
rootpw admin-pw
directory $work/db
CONF
slapadd -q -f "$work/slapd.conf" -l "$here/directory.ldif"
/usr/sbin/slapd -f "$work/slapd.conf" -h "ldap://127.0.0.1:$port/"
for i in $(seq 50); do [ -s "$work/slapd.pid" ] && exit 0; sleep 0.1; done
echo "slapd did not start" >&2; exit 1
