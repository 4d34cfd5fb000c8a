#!/bin/bash
# FTP servers on 127.0.0.1 for FTPSend (Debian's python3-pyftpdlib under /usr/bin/python3), all
# with user lansara / lansara and home $FTP_DIR, on free ports:
#   FTP_PORT       plain FTP
#   FTPS_PORT      FTP with explicit TLS, certificate from a test CA that the machine
#                  (update-ca-certificates) and Mono (cert-sync) trust; made once per machine
#   FTPS_BAD_PORT  FTP with explicit TLS, self-signed certificate that nothing trusts
free_port() { /usr/bin/python3 -c 'import socket; s = socket.socket(); s.bind(("127.0.0.1", 0)); print(s.getsockname()[1])'; }
FTP_DIR=$TEST_RUN_DIR/ftp
FTP_PORT=$(free_port)
FTPS_PORT=$(free_port)
FTPS_BAD_PORT=$(free_port)
export FTP_DIR FTP_PORT FTPS_PORT FTPS_BAD_PORT
mkdir -p $FTP_DIR
CA_DIR=/usr/local/share/lansara-test-ca
if [ ! -f $CA_DIR/ca.key ]; then
  mkdir -p $CA_DIR
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=LANSARA test CA" -keyout $CA_DIR/ca.key.new -out $CA_DIR/ca.crt 2>/dev/null
  cp $CA_DIR/ca.crt /usr/local/share/ca-certificates/lansara-test-ca.crt
  update-ca-certificates >/dev/null 2>&1
  cert-sync --quiet /etc/ssl/certs/ca-certificates.crt >/dev/null 2>&1
  mv $CA_DIR/ca.key.new $CA_DIR/ca.key
fi
TLS_DIR=$TEST_RUN_DIR/ftp-tls
mkdir -p $TLS_DIR
(
  cd $TLS_DIR
  printf 'subjectAltName=IP:127.0.0.1,DNS:localhost\n' >san.ext
  openssl req -newkey rsa:2048 -nodes -subj "/CN=localhost" -keyout good.key -out good.csr
  openssl x509 -req -in good.csr -CA $CA_DIR/ca.crt -CAkey $CA_DIR/ca.key -CAcreateserial -CAserial serial -days 30 -extfile san.ext -out good.crt
  cat good.crt good.key >good.pem
  openssl req -x509 -newkey rsa:2048 -nodes -days 30 -subj "/CN=localhost" -addext "subjectAltName=IP:127.0.0.1,DNS:localhost" -keyout bad.key -out bad.crt
  cat bad.crt bad.key >bad.pem
) >$TLS_DIR/openssl.log 2>&1

FTP_PY='
import sys
from pyftpdlib.authorizers import DummyAuthorizer
from pyftpdlib.handlers import FTPHandler, TLS_FTPHandler
from pyftpdlib.servers import FTPServer
port, home, cert = int(sys.argv[1]), sys.argv[2], sys.argv[3]
a = DummyAuthorizer()
a.add_user("lansara", "lansara", home, perm="elradfmwMT")
h = FTPHandler
if cert:
    h = TLS_FTPHandler
    h.certfile = cert
h.authorizer = a
FTPServer(("127.0.0.1", port), h).serve_forever()
'
/usr/bin/python3 -c "$FTP_PY" $FTP_PORT $FTP_DIR "" >$TEST_RUN_DIR/ftp.log 2>&1 &
PIDS="$PIDS $!"
/usr/bin/python3 -c "$FTP_PY" $FTPS_PORT $FTP_DIR $TLS_DIR/good.pem >$TEST_RUN_DIR/ftps.log 2>&1 &
PIDS="$PIDS $!"
/usr/bin/python3 -c "$FTP_PY" $FTPS_BAD_PORT $FTP_DIR $TLS_DIR/bad.pem >$TEST_RUN_DIR/ftps-bad.log 2>&1 &
PIDS="$PIDS $!"
for p in $FTP_PORT $FTPS_PORT $FTPS_BAD_PORT; do
  for i in $(seq 50); do (exec 3<>/dev/tcp/127.0.0.1/$p) 2>/dev/null && break; sleep 0.2; done
done
