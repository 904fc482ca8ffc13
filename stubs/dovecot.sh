#!/usr/bin/env bash
# Starts Debian's dovecot (package dovecot-imapd) as a test IMAP server with IDLE on 127.0.0.1:
# a plain port and an SSL port with a self-signed certificate, and one test user. Its files stay
# in one folder of its own. Run as root. Usage: stubs/dovecot.sh [folder] (default /tmp/imap-test)
# Settings: IMAP_PORT (1143), IMAPS_PORT (1993), IMAP_USER (tester), IMAP_PASSWORD (secret).
set -euo pipefail
dir=$(mkdir -p "${1:-/tmp/imap-test}" && cd "${1:-/tmp/imap-test}" && pwd)
port=${IMAP_PORT:-1143} sslport=${IMAPS_PORT:-1993}
user=${IMAP_USER:-tester} password=${IMAP_PASSWORD:-secret}
mkdir -p "$dir/run" "$dir/home"
[ -f "$dir/cert.pem" ] || openssl req -x509 -newkey rsa:2048 -nodes -days 365 -subj /CN=localhost \
    -keyout "$dir/key.pem" -out "$dir/cert.pem" 2>/dev/null
echo "$user:{PLAIN}$password" > "$dir/users"
chown -R nobody:nogroup "$dir/home"
cat > "$dir/dovecot.conf" <<CONF
base_dir = $dir/run
log_path = $dir/dovecot.log
protocols = imap
listen = 127.0.0.1
ssl = yes
ssl_cert = <$dir/cert.pem
ssl_key = <$dir/key.pem
disable_plaintext_auth = no
auth_mechanisms = plain login
passdb {
  driver = passwd-file
  args = $dir/users
}
userdb {
  driver = static
  args = uid=nobody gid=nogroup home=$dir/home/%u
}
mail_location = maildir:~/Maildir
service imap-login {
  inet_listener imap {
    port = $port
  }
  inet_listener imaps {
    port = $sslport
    ssl = yes
  }
}
CONF
dovecot -c "$dir/dovecot.conf" stop 2>/dev/null && sleep 1 || true
dovecot -c "$dir/dovecot.conf"
cat <<INFO
dovecot runs on 127.0.0.1: IMAP port $port, IMAPS port $sslport; user "$user", password "$password".
Deliver a message to $user:
  printf 'Subject: test\n\nhello\n' | /usr/lib/dovecot/dovecot-lda -c $dir/dovecot.conf -d $user
Stop it:
  dovecot -c $dir/dovecot.conf stop
INFO
