#!/bin/sh
# STAND-IN for the Active Directory domain controller: Debian's OpenLDAP slapd on 127.0.0.1:389 serving the sample
# domain in contoso.ldif (OUs, one nested, and computers) with the schema in computer.schema.
#   ldap.sh start DIR    loads the sample into a fresh database under DIR and starts slapd
#   ldap.sh stop DIR     stops it
set -e
here=$(cd "$(dirname "$0")" && pwd)
dir=$2
case "$1" in
start)
  rm -rf "$dir/db"
  mkdir -p "$dir/db"
  # Debian's core schema with the upper-case names first, so that DNs read OU=...,DC=... as in Active Directory.
  sed -e "s/NAME ( 'ou' /NAME ( 'OU' /" -e "s/NAME ( 'dc' /NAME ( 'DC' /" \
    /etc/ldap/schema/core.schema > "$dir/core.schema"
  sed -e "s|@DIR@|$dir|g" -e "s|@HERE@|$here|g" "$here/slapd.conf" > "$dir/slapd.conf"
  slapadd -q -f "$dir/slapd.conf" -l "$here/contoso.ldif"
  slapd -h ldap://127.0.0.1:389/ -f "$dir/slapd.conf"
  for i in $(seq 50); do
    ldapsearch -x -H ldap://127.0.0.1:389/ -s base -b "" >/dev/null 2>&1 && exit 0
    sleep 0.1
  done
  echo "slapd did not start" >&2; exit 1 ;;
stop)
  kill "$(cat "$dir/slapd.pid")" ;;
*)
  echo "usage: ldap.sh start|stop DIR" >&2; exit 2 ;;
esac
