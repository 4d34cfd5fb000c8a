#!/bin/bash
# For TCPin's GET-HTTP rows: Debian python3's http.server on 127.0.0.1 serving $HTTP_DIR (tests
# write the files their rows fetch there); every request it answers is logged in $HTTP_LOG.
# For TCPin's WSDL rows: the gardevo SOAP stand-in (stubs/GardevoSoap) at $GARDEVO_URL (the
# address in 001's App.config); it reads the call records from $GARDEVO_CDR, which tests write.
HTTP_DIR=$TEST_RUN_DIR/http
HTTP_PORT=${HTTP_PORT:-18090}
HTTP_LOG=$TEST_RUN_DIR/http.log
GARDEVO_CDR=$TEST_RUN_DIR/gardevo-cdr.json
GARDEVO_URL=http://127.0.0.1:18089/WSUSCALL
export HTTP_DIR HTTP_PORT HTTP_LOG GARDEVO_CDR GARDEVO_URL
mkdir -p $HTTP_DIR
echo '[]' >$GARDEVO_CDR
/usr/bin/python3 -u -m http.server $HTTP_PORT --bind 127.0.0.1 --directory $HTTP_DIR >$HTTP_LOG 2>&1 &
PIDS="$PIDS $!"
mono stubs/GardevoSoap/bin/Debug/net48/GardevoSoap.exe $GARDEVO_URL/ $GARDEVO_CDR >$TEST_RUN_DIR/gardevo.log 2>&1 &
PIDS="$PIDS $!"
for p in $HTTP_PORT 18089; do
  for i in $(seq 50); do (exec 3<>/dev/tcp/127.0.0.1/$p) 2>/dev/null && break; sleep 0.2; done
done
