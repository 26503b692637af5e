#!/bin/bash
# Runs the tests under Xvfb, with dovecot serving the messages of tests/dovecot/mail on
# 127.0.0.1:10110 (user alice, password secret) for as long as they run.
set -e
cd "$(dirname "$0")"
export POP_DIR=$(mktemp -d) MONO_IOMAP=all
chmod 755 "$POP_DIR"
mkdir -p "$POP_DIR/home/alice/Maildir/cur" "$POP_DIR/home/alice/Maildir/tmp"
cp -r dovecot/mail "$POP_DIR/home/alice/Maildir/new"
echo 'alice:{PLAIN}secret' > "$POP_DIR/users"
sed "s|@DIR@|$POP_DIR|g" dovecot/dovecot.conf > "$POP_DIR/dovecot.conf"
chown -R nobody:nogroup "$POP_DIR/home"
dovecot -c "$POP_DIR/dovecot.conf"
trap 'kill $(cat "$POP_DIR/run/master.pid")' EXIT
xvfb-run -a dotnet test "$@"
