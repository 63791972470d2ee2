#!/usr/bin/env bash
# Dovecot for the mail backup/restore tests and runs: installed if missing, plain IMAP on loopback
# (IMAP_PORT, default 10143, and 143, where smart restore looks for the local IMAP server:
# MailSrvProvider.CreateIMAPProvider names 127.0.0.1:143), started as root and serving mail as the mail user, mailboxes as
# maildirs under DOVECOT_DIR. Users come from a passwd-file, each with the password IMAP_PASSWORD:
# alice and bob in example.com and in example.org for the README runs; t1..t4 in a domain for each
# test project that may run at the same time as another (test, restore: 012; backup: 033; source,
# target: 034).
set -euo pipefail

PORT=${IMAP_PORT:-10143}
PASSWORD=${IMAP_PASSWORD:-secret}
DIR=${DOVECOT_DIR:-/tmp/migrator-dovecot}

if ! command -v dovecot >/dev/null || [ ! -e /usr/lib/dovecot/imap ]; then
    export DEBIAN_FRONTEND=noninteractive
    apt-get update && apt-get install -y dovecot-imapd
fi

if [ -f "$DIR/run/master.pid" ] && kill -0 "$(cat "$DIR/run/master.pid")" 2>/dev/null; then
    echo "Dovecot already on 127.0.0.1:$PORT ($DIR)"
    exit 0
fi

mkdir -p "$DIR/run" "$DIR/state" "$DIR/mail"
chmod 755 "$DIR"
chown mail:mail "$DIR/mail"

: > "$DIR/users"
for domain in example.com example.org; do
    for user in alice bob; do echo "$user@$domain:{PLAIN}$PASSWORD" >> "$DIR/users"; done
done
for domain in test.example.com restore.example.com backup.example.com source.example.com target.example.com; do
    for user in t1 t2 t3 t4; do echo "$user@$domain:{PLAIN}$PASSWORD" >> "$DIR/users"; done
done

cat > "$DIR/dovecot.conf" <<CONF
protocols = imap
listen = 127.0.0.1
base_dir = $DIR/run
state_dir = $DIR/state
log_path = $DIR/dovecot.log
ssl = no
disable_plaintext_auth = no
auth_mechanisms = plain login
auth_failure_delay = 0
mail_location = maildir:$DIR/mail/%u
service imap-login {
  inet_listener imap {
    port = $PORT
  }
  inet_listener smart_restore {
    port = 143
  }
}
passdb {
  driver = passwd-file
  args = scheme=PLAIN $DIR/users
}
userdb {
  driver = static
  args = uid=mail gid=mail home=$DIR/mail/%u
}
first_valid_uid = 8
CONF

dovecot -c "$DIR/dovecot.conf" -F > "$DIR/stdout.log" 2>&1 &
for i in $(seq 1 30); do
    (exec 3<>"/dev/tcp/127.0.0.1/$PORT") 2>/dev/null && break
    sleep 1
done
(exec 3<>"/dev/tcp/127.0.0.1/$PORT") 2>/dev/null || { cat "$DIR/dovecot.log" "$DIR/stdout.log" 2>/dev/null; exit 1; }
echo "Dovecot on 127.0.0.1:$PORT ($DIR)"
