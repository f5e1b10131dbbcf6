#!/bin/bash
# Builds the site and starts stand-ins for its Windows hosts, replacing an earlier run's.
set -e
cd "$(dirname "$0")"
dotnet build src
for p in $(cat ad/*.pid 2>/dev/null); do kill $p && tail --pid=$p -f /dev/null; done
rm -rf ad && mkdir ad
samba-tool domain provision --targetdir=$PWD/ad --realm=AD.TEST --domain=AD --server-role=dc \
  --dns-backend=NONE --adminpass=Admin-Pass1 --option="server services=ldap" --option="interfaces=lo" \
  --option="bind interfaces only=yes" --option="pid directory=$PWD/ad" >ad/provision.log 2>&1
samba -s ad/etc/smb.conf -l ad --option='ldap server require strong auth=no' >ad/samba.log 2>&1
samba-tool domain passwordsettings set --min-pwd-age=0 --account-lockout-threshold=2 -s ad/etc/smb.conf
for u in alice bob; do samba-tool user create $u Start-Pass1 -s ad/etc/smb.conf; done
fastcgi-mono-server4 /applications=/:$PWD/src /socket=tcp:127.0.0.1:9000 >ad/fastcgi.log 2>&1 &
echo $! >ad/fastcgi.pid
nginx -p $PWD -c stubs/nginx.conf
for i in {1..60}; do
  (: </dev/tcp/127.0.0.1/389) 2>/dev/null && curl -sfu alice: -o /dev/null 127.0.0.1:8080/change.aspx && exit
  sleep 1
done
false
