#!/usr/bin/env bash
# Stands in for the cloud IMAP mail server: Dovecot (Debian dovecot-imapd) on 127.0.0.1:143,
# plain IMAP without SSL, with its own config, passwd-file and Maildir folders under
# RUNDIR/dovecot, and the sample user carol@archive.test (password Carol.Pass1; the login
# "carol" is taken as carol@archive.test) holding a few mails in Inbox and Sent (Sent is the
# special-use \Sent mailbox). Its base_dir, pid and logs stay under RUNDIR/dovecot, so the
# system's /etc/dovecot and dovecot service stay untouched.
# usage: dovecot.sh RUNDIR        make the sample data where missing, start
#        dovecot.sh RUNDIR stop   stop it
set -euo pipefail
run=${1:?usage: dovecot.sh RUNDIR [stop]}
mkdir -p "$run"
dir=$(cd "$run" && pwd)/dovecot
conf="$dir/dovecot.conf"
pidfile="$dir/run/master.pid"
home="$dir/mail/archive.test/carol"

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

running && exit 0

# The mail processes run as the unprivileged user mail; the login and auth processes keep
# Dovecot's own unprivileged users (dovenull, dovecot). They must be able to pass through
# the run folder.
uid=$(id -u mail)
gid=$(id -g mail)
mkdir -p "$dir/run" "$dir/state"
chmod o+x "$run" "$dir"

cat > "$conf" <<CONF
instance_name = archive-dovecot
base_dir = $dir/run
state_dir = $dir/state
log_path = $dir/dovecot.log
listen = 127.0.0.1
protocols = imap
ssl = no
disable_plaintext_auth = no
auth_mechanisms = plain login
auth_default_realm = archive.test
first_valid_uid = $uid
first_valid_gid = $gid
mail_location = maildir:~/Maildir
passdb {
  driver = passwd-file
  args = scheme=PLAIN username_format=%u $dir/users
}
userdb {
  driver = passwd-file
  args = username_format=%u $dir/users
}
namespace inbox {
  inbox = yes
  separator = /
  mailbox Sent {
    special_use = \\Sent
    auto = subscribe
  }
}
service imap-login {
  inet_listener imap {
    address = 127.0.0.1
    port = 143
  }
  inet_listener imaps {
    port = 0
  }
}
CONF

# passwd-file: user:password:uid:gid:gecos:home:shell:extra
if [ ! -f "$dir/users" ]; then
  echo "carol@archive.test:{PLAIN}Carol.Pass1:$uid:$gid::$home::" > "$dir/users"
  chown root:dovecot "$dir/users"
  chmod 0640 "$dir/users"
fi

# One mail into a Maildir folder; its file time is its arrival date (IMAP INTERNALDATE).
# deliver FOLDERDIR SEEN(0|1) DAYS-AGO N  < message text
deliver() {
  local folder=$1 seen=$2 days=$3 n=$4 when file size
  when=$(( $(date +%s) - days * 86400 ))
  mkdir -p "$folder/cur" "$folder/new" "$folder/tmp"
  cat > "$folder/tmp/mail"
  size=$(stat -c %s "$folder/tmp/mail")
  if [ "$seen" = 1 ]; then
    file="$folder/cur/$when.M${n}P1.archive,S=$size:2,S"
  else
    file="$folder/new/$when.M${n}P1.archive,S=$size"
  fi
  mv "$folder/tmp/mail" "$file"
  touch -d "@$when" "$file"
}

# RFC 5322 date, DAYS ago
maildate() { LC_ALL=C date -R -d "@$(( $(date +%s) - $1 * 86400 ))"; }

if [ ! -d "$home/Maildir" ]; then
  rm -rf "$dir/mail"
  inbox="$home/Maildir"
  sent="$home/Maildir/.Sent"

  deliver "$inbox" 1 95 1 <<MAIL
Return-Path: <alice@archive.test>
From: Alice Archer <alice@archive.test>
To: Carol Cloud <carol@archive.test>
Subject: Quarterly figures
Date: $(maildate 95)
Message-ID: <sample-carol-1@archive.test>
MIME-Version: 1.0
Content-Type: multipart/mixed; boundary="=_figures"

--=_figures
Content-Type: text/plain; charset=utf-8
Content-Transfer-Encoding: 8bit

Hi Carol,

the quarterly figures are attached.

Alice

--=_figures
Content-Type: text/csv; name="figures.csv"
Content-Disposition: attachment; filename="figures.csv"
Content-Transfer-Encoding: base64

$(printf 'quarter;mails;archived\nQ1;1200;1180\nQ2;1350;1342\n' | base64)
--=_figures--
MAIL

  deliver "$sent" 1 94 2 <<MAIL
From: Carol Cloud <carol@archive.test>
To: Alice Archer <alice@archive.test>
Subject: Re: Quarterly figures
Date: $(maildate 94)
Message-ID: <sample-carol-2@archive.test>
In-Reply-To: <sample-carol-1@archive.test>
MIME-Version: 1.0
Content-Type: text/plain; charset=utf-8

Thanks Alice, got them.

Carol
MAIL

  deliver "$inbox" 1 62 3 <<MAIL
Return-Path: <bob@archive.test>
From: Bob Baker <bob@archive.test>
To: Carol Cloud <carol@archive.test>
Cc: Alice Archer <alice@archive.test>
Subject: Project kickoff
Date: $(maildate 62)
Message-ID: <sample-carol-3@archive.test>
MIME-Version: 1.0
Content-Type: text/plain; charset=utf-8

Hello Carol,

the kickoff meeting is on Monday at 10:00 in room 2.

Bob
MAIL

  deliver "$sent" 1 61 4 <<MAIL
From: Carol Cloud <carol@archive.test>
To: Bob Baker <bob@archive.test>
Subject: Re: Project kickoff
Date: $(maildate 61)
Message-ID: <sample-carol-4@archive.test>
In-Reply-To: <sample-carol-3@archive.test>
MIME-Version: 1.0
Content-Type: text/plain; charset=utf-8

I will be there.

Carol
MAIL

  deliver "$inbox" 0 30 5 <<MAIL
Return-Path: <bob@archive.test>
From: Bob Baker <bob@archive.test>
To: Carol Cloud <carol@archive.test>
Subject: Lunch on Friday
Date: $(maildate 30)
Message-ID: <sample-carol-5@archive.test>
MIME-Version: 1.0
Content-Type: text/plain; charset=utf-8

Shall we have lunch on Friday?

Bob
MAIL

  deliver "$inbox" 0 8 6 <<MAIL
Return-Path: <alice@archive.test>
From: Alice Archer <alice@archive.test>
To: Carol Cloud <carol@archive.test>
Subject: Holiday plan
Date: $(maildate 8)
Message-ID: <sample-carol-6@archive.test>
MIME-Version: 1.0
Content-Type: multipart/alternative; boundary="=_holiday"

--=_holiday
Content-Type: text/plain; charset=utf-8

The holiday plan for the team: Alice 1-14 August, Bob 15-28 August.

--=_holiday
Content-Type: text/html; charset=utf-8

<html><body><p>The holiday plan for the team:</p><ul><li>Alice 1-14 August</li><li>Bob 15-28 August</li></ul></body></html>

--=_holiday--
MAIL

  chown -R "$uid:$gid" "$dir/mail"
  chmod -R go-rwx "$home"
fi

if ! runuser -u mail -- test -x "$home" 2>/dev/null; then
  echo "dovecot.sh: the user mail cannot reach $home; make the folders above it passable (chmod o+x)" >&2
  exit 1
fi

if (exec 3<>/dev/tcp/127.0.0.1/143) 2>/dev/null; then
  echo "dovecot.sh: another server already listens on 127.0.0.1:143" >&2
  exit 1
fi
dovecot -c "$conf" </dev/null >/dev/null 2>&1
for i in $(seq 1 50); do
  (exec 3<>/dev/tcp/127.0.0.1/143) 2>/dev/null && exit 0
  sleep 0.1
done
echo "dovecot.sh: Dovecot did not answer on 127.0.0.1:143 (see $dir/dovecot.log)" >&2
exit 1
