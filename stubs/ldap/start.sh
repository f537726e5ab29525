#!/bin/sh
# Directory stand-in: starts Debian's OpenLDAP slapd on ldap://127.0.0.1:389/ with a fresh
# config and database in a working folder, loaded from directory.ldif (+ groups.ldif),
# AD-like schema ad.schema and root DSE rootdse.ldif. Idempotent: stops the slapd an
# earlier run started (by its pid file) first.
# Env: LDAP_WORKDIR (default /tmp/security-ldap), LDAP_URL (default ldap://127.0.0.1:389/),
# LDAP_LOGLEVEL (slapd loglevel, e.g. stats; log in $LDAP_WORKDIR/slapd.log).
set -e
HERE=$(cd "$(dirname "$0")" && pwd)
WORK=${LDAP_WORKDIR:-/tmp/security-ldap}
URL=${LDAP_URL:-ldap://127.0.0.1:389/}
BASE="DC=example,DC=local"
ADMIN="CN=Administrator,CN=Users,$BASE"
PW=AdminPass1

if [ -f "$WORK/slapd.pid" ]; then
  PID=$(cat "$WORK/slapd.pid")
  if kill "$PID" 2>/dev/null; then
    i=0; while kill -0 "$PID" 2>/dev/null && [ $i -lt 50 ]; do sleep 0.1; i=$((i+1)); done
  fi
fi
rm -rf "$WORK"; mkdir -p "$WORK/db"

cat > "$WORK/slapd.conf" <<CONF
include /etc/ldap/schema/core.schema
include /etc/ldap/schema/cosine.schema
include /etc/ldap/schema/inetorgperson.schema
include $HERE/ad.schema
modulepath /usr/lib/ldap
moduleload back_mdb
moduleload memberof
moduleload rwm
pidfile $WORK/slapd.pid
argsfile $WORK/slapd.args
logfile $WORK/slapd.log
loglevel ${LDAP_LOGLEVEL:-none}
rootDSE $HERE/rootdse.ldif
access to attrs=userPassword by self write by anonymous auth by * none
access to * by self write by * read
database mdb
suffix "$BASE"
rootdn "$ADMIN"
rootpw $PW
directory $WORK/db
maxsize 104857600
index objectClass eq
overlay memberof
memberof-group-oc group
memberof-member-ad member
memberof-memberof-ad memberOf
memberof-refint true
overlay rwm
rwm-map attribute distinguishedName entryDN
CONF

slapadd -q -f "$WORK/slapd.conf" -l "$HERE/directory.ldif"
slapd -f "$WORK/slapd.conf" -h "$URL" || { echo "slapd did not start on $URL (port in use?)" >&2; exit 1; }
i=0
until ldapsearch -x -H "$URL" -b "" -s base namingContexts >/dev/null 2>&1; do
  i=$((i+1)); [ $i -gt 100 ] && { echo "slapd did not answer on $URL" >&2; exit 1; }
  sleep 0.1
done
ldapadd -x -H "$URL" -D "$ADMIN" -w "$PW" -f "$HERE/groups.ldif" >/dev/null
echo "slapd running on $URL (pid $(cat "$WORK/slapd.pid")), base $BASE"
