#!/usr/bin/env bash
# bash run.sh install | start | test | stop
#   install: Debian packages the program needs (as root)
#   start:   builds src/, starts MariaDB with fresh sample data, the FTP server and the web host (nginx + fastcgi-mono-server4) on 127.0.0.1
#   test:    start, run the tests in tests/, stop; the last line reads "N passed, N failed"
set -eu
ROOT=$(cd "$(dirname "$0")" && pwd)
RUN=/tmp/countstock          # PathFileCountStock in src/Web.config is $RUN/files/
DBPORT=3307 FTPPORT=2121 FCGIPORT=9000 PORT=${PORT:-8080}

stop() {
  for p in web ftp db; do [ -f $RUN/$p.pid ] && kill "$(cat $RUN/$p.pid)" 2>/dev/null || true; done
  [ -f $RUN/nginx.pid ] && kill "$(cat $RUN/nginx.pid)" 2>/dev/null || true
  sleep 2
}

start() {
  stop
  rm -rf $RUN && mkdir -p $RUN/db $RUN/files $RUN/ftp/OUT $RUN/ftp/IN $RUN/ftp/IN-BUP
  dotnet build "$ROOT/src/App.vbproj" -nologo -v q
  mariadb-install-db --no-defaults --datadir=$RUN/db --user=root > $RUN/db-install.log 2>&1
  setsid mariadbd --no-defaults --datadir=$RUN/db --socket=$RUN/db.sock --port=$DBPORT --bind-address=127.0.0.1 --user=root \
    --pid-file=$RUN/mariadb.pid > $RUN/db.log 2>&1 < /dev/null & echo $! > $RUN/db.pid
  for i in $(seq 60); do mariadb-admin --socket=$RUN/db.sock ping > /dev/null 2>&1 && break; sleep 1; done
  mariadb --socket=$RUN/db.sock -uroot -e "CREATE DATABASE countstock CHARACTER SET utf8mb4;
    CREATE USER 'countstock'@'127.0.0.1' IDENTIFIED BY 'countstock'; GRANT ALL ON countstock.* TO 'countstock'@'127.0.0.1';"
  cat "$ROOT/db/schema.sql" "$ROOT/db/sample.sql" | mariadb --socket=$RUN/db.sock -uroot countstock
  setsid /usr/bin/python3 -m pyftpdlib -i 127.0.0.1 -p $FTPPORT -w -d $RUN/ftp -u audit -P audit > $RUN/ftp.log 2>&1 < /dev/null & echo $! > $RUN/ftp.pid
  MONO_IOMAP=all setsid fastcgi-mono-server4 /applications=/:"$ROOT/src/" /socket=tcp:127.0.0.1:$FCGIPORT > $RUN/web.log 2>&1 < /dev/null & echo $! > $RUN/web.pid
  cat > $RUN/nginx.conf <<NGINX
pid $RUN/nginx.pid;
error_log $RUN/nginx.log;
events {}
http {
  access_log off;
  server {
    listen 127.0.0.1:$PORT;
    root $ROOT/src;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_param PATH_INFO "";
      fastcgi_pass 127.0.0.1:$FCGIPORT;
    }
  }
}
NGINX
  nginx -c $RUN/nginx.conf
  for i in $(seq 120); do curl -sf -o /dev/null http://127.0.0.1:$PORT/logout.aspx && break; sleep 1; done
  echo "Open http://127.0.0.1:$PORT/CountStockByAudit.aspx?LangID=1&StaffID=1&StaffRoleID=1&InvenID=1 and sign in as admin / admin"
}

case "${1:-}" in
  install)
    apt-get update
    DEBIAN_FRONTEND=noninteractive apt-get install -y mono-complete mono-fastcgi-server4 nginx mariadb-server python3-pyftpdlib curl ;;
  start) start ;;
  stop) stop ;;
  test)
    start
    set +e
    dotnet test "$ROOT/tests" -nologo 2>&1 | tee $RUN/test.log
    stop
    sed -n 's/.*Failed: *\([0-9]*\), Passed: *\([0-9]*\).*/\2 passed, \1 failed/p' $RUN/test.log | tail -1 | tee $RUN/summary
    grep -q ' passed, 0 failed' $RUN/summary ;;
  *) echo "usage: bash run.sh install|start|test|stop"; exit 2 ;;
esac
