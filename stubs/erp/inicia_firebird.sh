#!/bin/bash
# Starts the local Firebird server (Debian's firebird3.0-server) with SYSDBA's password set to
# masterkey, the login that McBancoFB.ini gives the program. Run as root; a server that already
# takes that login is left as it is.
entra() { fbsvcmgr localhost:service_mgr -user SYSDBA -password masterkey -info_server_version >/dev/null 2>&1; }
entra && exit 0
pkill -x fbguard; pkill -x firebird; sleep 1
echo "create or alter user SYSDBA password 'masterkey' using plugin Srp; commit;" |
  isql-fb -q -user SYSDBA /var/lib/firebird/3.0/system/security3.fdb || exit 1
/usr/sbin/fbguard -daemon -forever
for i in $(seq 30); do entra && exit 0; sleep 1; done
echo "Firebird nao respondeu" >&2
exit 1
