#!/bin/bash
# SQL Server stand-in (stubs/TdsServer) on 127.0.0.1:$TDS_PORT, doing the work on the MariaDB of
# 10-mariadb.sh (127.0.0.1:3306), for TCPin's Microsoft SQL rows (MySqlIP "127.0.0.1,$TDS_PORT").
TDS_PORT=14330
export TDS_PORT
mono stubs/TdsServer/bin/Debug/net48/TdsServer.exe $TDS_PORT 127.0.0.1 3306 >$TEST_RUN_DIR/tdsserver.log 2>&1 &
PIDS="$PIDS $!"
for i in $(seq 60); do (exec 3<>/dev/tcp/127.0.0.1/$TDS_PORT) 2>/dev/null && break; sleep 0.5; done
