#!/bin/bash
# Starts (start) or stops (stop) the test directory: Samba's AD domain controller on the
# loopback interface, provisioned afresh in a temporary folder on every start.
set -e
D=/tmp/seltazo-dc
stop() { [ -f $D/samba.pid ] && kill $(cat $D/samba.pid) 2>/dev/null; rm -f $D/samba.pid; }
if [ "$1" = stop ]; then stop; exit 0; fi
stop; sleep 1; rm -rf $D
samba-tool domain provision --targetdir=$D --server-role=dc --dns-backend=NONE \
  --realm=SELTAZO.TEST --domain=SELTAZO --host-name=dc1 --adminpass='Passw0rd!Test' \
  --option="interfaces=lo" --option="bind interfaces only=yes" --option="server services=ldap" \
  --option="dsdb:schema update allowed=true" \
  --option="pid directory=$D" --option="log file=$D/log" > $D.log 2>&1
# Exchange's mailNickname attribute, which ADT.ListMails filters on.
S="CN=Schema,CN=Configuration,DC=seltazo,DC=test"
ldbmodify -H $D/private/sam.ldb --option="dsdb:schema update allowed=true" > /dev/null <<LDIF
dn: CN=ms-Exch-Mail-Nickname,$S
changetype: add
objectClass: attributeSchema
attributeID: 1.2.840.113556.1.2.447
lDAPDisplayName: mailNickname
attributeSyntax: 2.5.5.12
oMSyntax: 64
isSingleValued: TRUE
LDIF
ldbmodify -H $D/private/sam.ldb --option="dsdb:schema update allowed=true" > /dev/null <<LDIF
dn: CN=User,$S
changetype: modify
add: mayContain
mayContain: mailNickname
LDIF
# Simple binds over plain LDAP (loopback only); provision leaves this option out of smb.conf.
sed -i 's/^\[global\]/&\n\tldap server require strong auth = no/' $D/etc/smb.conf
samba -s $D/etc/smb.conf -D
for i in $(seq 60); do
  ldbsearch -H ldap://127.0.0.1 --simple-bind-dn='Administrator@seltazo.test' --password='Passw0rd!Test' \
    -b DC=seltazo,DC=test -s base dn > /dev/null 2>&1 && exit 0
  sleep 1
done
echo "the directory server did not answer" >&2; exit 1
