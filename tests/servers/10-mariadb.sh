# MariaDB on 127.0.0.1:3306 (Debian's mariadb-server), for the MySQL rows of TCPin and for
# the SQL Server stand-in. Database tcpin, user tcpin / tcpin.
MYSQL_DIR=$TEST_RUN_DIR/mariadb
mkdir -p $MYSQL_DIR
mariadb-install-db --user=root --datadir=$MYSQL_DIR/data --auth-root-authentication-method=normal >$MYSQL_DIR/install.log
mariadbd --no-defaults --user=root --datadir=$MYSQL_DIR/data --socket=$MYSQL_DIR/sock --port=3306 --bind-address=127.0.0.1 --pid-file=$MYSQL_DIR/pid >$MYSQL_DIR/log 2>&1 &
PIDS="$PIDS $!"
for i in $(seq 60); do mariadb --socket=$MYSQL_DIR/sock -uroot -e 'select 1' >/dev/null 2>&1 && break; sleep 0.5; done
mariadb --socket=$MYSQL_DIR/sock -uroot -e "CREATE DATABASE IF NOT EXISTS tcpin; CREATE USER IF NOT EXISTS 'tcpin'@'127.0.0.1' IDENTIFIED BY 'tcpin'; CREATE USER IF NOT EXISTS 'tcpin'@'localhost' IDENTIFIED BY 'tcpin'; GRANT ALL ON tcpin.* TO 'tcpin'@'127.0.0.1'; GRANT ALL ON tcpin.* TO 'tcpin'@'localhost';"
