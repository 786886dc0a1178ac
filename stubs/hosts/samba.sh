#!/usr/bin/env bash
# Stands in for the Active Directory domain controller: a Samba AD DC (Debian samba,
# samba-ad-dc, samba-ad-provision, ldb-tools) with realm ARCHIVE.TEST / domain ARCHIVE,
# its data under RUNDIR/samba, LDAP on 127.0.0.1:389 only, plus the sample users and the
# mail-enabled group ArchiveUsers. The system's /etc/samba and samba service stay untouched.
# usage: samba.sh RUNDIR        provision where missing, start, add missing sample data
#        samba.sh RUNDIR stop   stop it
set -euo pipefail
run=${1:?usage: samba.sh RUNDIR [stop]}
mkdir -p "$run"
dir=$(cd "$run" && pwd)/samba
conf="$dir/etc/smb.conf"
pidfile="$dir/run/samba.pid"

running() { [ -f "$pidfile" ] && kill -0 "$(cat "$pidfile")" 2>/dev/null; }

if [ "${2:-}" = stop ]; then
  if running; then
    pid=$(cat "$pidfile")
    kill "$pid"
    for i in $(seq 1 50); do kill -0 "$pid" 2>/dev/null || break; sleep 0.1; done
  fi
  rm -f "$pidfile"
  exit 0
fi

if [ ! -f "$dir/private/sam.ldb" ]; then
  rm -rf "$dir"
  mkdir -p "$dir"
  samba-tool domain provision --targetdir="$dir" --realm=ARCHIVE.TEST --domain=ARCHIVE \
    --server-role=dc --dns-backend=NONE --adminpass=Admin.Pass1 --use-rfc2307 \
    --host-ip=127.0.0.1 >"$dir/provision.log" 2>&1
  # Only LDAP is served, on loopback, with simple binds allowed without TLS (the code binds
  # a user name and password); every socket, pid and log file stays under $dir.
  mkdir -p "$dir/run" "$dir/log"
  sed -i '/^\[global\]/a\
	ldap server require strong auth = no\
	interfaces = lo\
	bind interfaces only = yes\
	server services = ldap\
	pid directory = '"$dir"'/run\
	ncalrpc dir = '"$dir"'/run/ncalrpc\
	winbindd socket directory = '"$dir"'/run/winbindd\
	ntp signd socket directory = '"$dir"'/run/ntp_signd\
	log file = '"$dir"'/log/samba.log' "$conf"
  sed -i '/^\tlog file = \/var\/log/d; /^\tserver services = s3fs/d' "$conf"
  # Sample passwords must not expire.
  samba-tool domain passwordsettings set -s "$conf" -H "$dir/private/sam.ldb" --max-pwd-age=0 >/dev/null
fi

# Sample users (login, password, given name, surname; samba-tool sets displayName
# "given surname" and userPrincipalName login@archive.test) and the group.
sam() { samba-tool "$@" -s "$conf" -H "$dir/private/sam.ldb"; }
have=$(sam user list; sam group list)
add_user() {
  grep -qx "$1" <<<"$have" && return 0
  sam user create "$1" "$2" --given-name="$3" --surname="$4" --mail-address="$1@archive.test" >/dev/null
}
add_user alice Alice.Pass1 Alice Archer
add_user bob Bob.Pass1 Bob Baker
add_user svc-archive Service.Pass1 Archive Service
add_user carol Carol.Pass1 Carol Cloud
add_user journal Journal.Pass1 Journal Mailbox
if ! grep -qx ArchiveUsers <<<"$have"; then
  sam group add ArchiveUsers --mail-address=archiveusers@archive.test >/dev/null
  sam group addmembers ArchiveUsers alice,bob >/dev/null
fi

if ! running; then
  samba -s "$conf" -M single </dev/null >/dev/null 2>&1
fi
answers() { ldbsearch -H ldap://127.0.0.1 -s base -b "" defaultNamingContext 2>/dev/null | grep -q '^defaultNamingContext:'; }
for i in $(seq 1 100); do answers && break; sleep 0.1; done
running && answers || { echo "samba: LDAP does not answer on 127.0.0.1:389 (see $dir/log)" >&2; exit 1; }
# Of what Exchange adds to AD, only the container that New ADController opens
# (configuration NC, "cn=Microsoft Exchange,cn=Services"); the Exchange schema is not in Samba,
# so users have no msExchHomeServerName and the code falls back to the preferences'
# ExchangeServer and ExchangeServerVersion.
exch="CN=Microsoft Exchange,CN=Services,CN=Configuration,DC=archive,DC=test"
admin=(-H ldap://127.0.0.1 -U 'ARCHIVE\Administrator%Admin.Pass1')
if ! ldbsearch "${admin[@]}" -s base -b "$exch" dn 2>/dev/null | grep -q '^dn:'; then
  printf 'dn: %s\nobjectClass: container\n' "$exch" | ldbadd "${admin[@]}" >/dev/null
fi
echo "samba: AD DC for ARCHIVE.TEST on ldap://127.0.0.1:389"
