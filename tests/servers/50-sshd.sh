#!/bin/bash
# OpenSSH sshd on 127.0.0.1:$SSHD_PORT (a free port) for FTPSend's sFTP rows: password user $SSHD_USER /
# $SSHD_PASSWORD (a system user, made here if missing), files under $SSHD_DIR, host key
# fingerprint in $SSHD_FINGERPRINT (as "ssh-ed25519 255 SHA256:...").
SSHD_PORT=$(/usr/bin/python3 -c 'import socket; s = socket.socket(); s.bind(("127.0.0.1", 0)); print(s.getsockname()[1])')
SSHD_USER=lansarasftp
SSHD_PASSWORD=lansara
SSHD_DIR=$TEST_RUN_DIR/sftp
export SSHD_PORT SSHD_USER SSHD_PASSWORD SSHD_DIR
id $SSHD_USER >/dev/null 2>&1 || useradd -M -d /nonexistent -s /bin/sh $SSHD_USER
echo "$SSHD_USER:$SSHD_PASSWORD" | chpasswd
chmod o+x $TEST_RUN_DIR
mkdir -p $SSHD_DIR /run/sshd
chmod 777 $SSHD_DIR
rm -f $TEST_RUN_DIR/sshd_host_key*
ssh-keygen -q -t ed25519 -N '' -f $TEST_RUN_DIR/sshd_host_key
SSHD_FINGERPRINT="ssh-ed25519 255 $(ssh-keygen -l -E sha256 -f $TEST_RUN_DIR/sshd_host_key.pub | cut -d' ' -f2)"
export SSHD_FINGERPRINT
cat >$TEST_RUN_DIR/sshd_config <<EOF
ListenAddress 127.0.0.1
Port $SSHD_PORT
HostKey $TEST_RUN_DIR/sshd_host_key
PidFile $TEST_RUN_DIR/sshd.pid
PasswordAuthentication yes
KbdInteractiveAuthentication no
UsePAM no
StrictModes no
AllowUsers $SSHD_USER
Subsystem sftp internal-sftp
EOF
/usr/sbin/sshd -D -e -f $TEST_RUN_DIR/sshd_config >$TEST_RUN_DIR/sshd.log 2>&1 &
PIDS="$PIDS $!"
for i in $(seq 50); do (exec 3<>/dev/tcp/127.0.0.1/$SSHD_PORT) 2>/dev/null && break; sleep 0.2; done
