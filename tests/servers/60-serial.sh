# Serial device stand-in: a socat pty pair. TCPin opens SERIAL_APP; tests write the device's
# bytes into SERIAL_DEV. The modem-control shim (stubs/serial/modemctl.c) is preloaded into the
# test run so that Mono's SerialPort can open the pty with DTR and RTS set.
gcc -shared -fPIC -O2 -o $TEST_RUN_DIR/modemctl.so stubs/serial/modemctl.c -ldl
export SERIAL_APP=$TEST_RUN_DIR/serial-app SERIAL_DEV=$TEST_RUN_DIR/serial-dev
socat pty,raw,echo=0,link=$SERIAL_APP pty,raw,echo=0,link=$SERIAL_DEV &
PIDS="$PIDS $!"
for i in $(seq 20); do [ -e $SERIAL_APP ] && [ -e $SERIAL_DEV ] && break; sleep 0.25; done
export LD_PRELOAD=$TEST_RUN_DIR/modemctl.so
