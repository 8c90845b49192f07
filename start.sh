#!/usr/bin/env bash
# Starts the program in the background: the SQL Server stand-in (stubs/SqlServer) with the schema and the
# sample data, the online host stand-in (stubs/OnlineHost), and nginx with fastcgi-mono-server4 serving the
# WebSuite at / and the mobile REST service at /BQOWS. "./start.sh stop" stops what it started.
# Build first (dotnet build BQ.slnx). The applications run from $BQ_RUN/site: links to the sources, with the
# settings file and the service's web.config pointed at this run's ports.
# Environment: BQ_RUN (folder for the database, logs and pids; default ./run), BQ_WEB_PORT (8080),
# BQ_SQL_PORT (14330), BQ_HOST_PORT (14331), BQ_FCGI_PORT (14332),
# BQ_SAMPLE (data script loaded into a new database; default stubs/SqlServer/SampleData.sql, empty for none).
set -e
cd "$(dirname "$0")"
ROOT=$PWD
RUN=${BQ_RUN:-$ROOT/run}
WEB_PORT=${BQ_WEB_PORT:-8080}
SQL_PORT=${BQ_SQL_PORT:-14330}
HOST_PORT=${BQ_HOST_PORT:-14331}
FCGI_PORT=${BQ_FCGI_PORT:-14332}
SAMPLE=${BQ_SAMPLE-$ROOT/stubs/SqlServer/SampleData.sql}
export MONO_IOMAP=all

if [ "$1" = stop ]; then
  [ -f "$RUN/pids" ] && kill $(cat "$RUN/pids") 2>/dev/null || true
  rm -f "$RUN/pids"
  exit 0
fi

mkdir -p "$RUN/tmp"
SQLDLL=$ROOT/stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll
HOSTEXE=$ROOT/stubs/OnlineHost/bin/Debug/net48/OnlineHost.exe
[ -f "$SQLDLL" ] && [ -f "$HOSTEXE" ] || dotnet build -v q "$ROOT/BQ.slnx" >/dev/null

wait_port() {
  for _ in $(seq 1 300); do
    (exec 3<>/dev/tcp/127.0.0.1/$1) 2>/dev/null && return 0
    sleep 0.2
  done
  echo "nothing answers on port $1" >&2
  return 1
}
ports() { sed -e "s/127\.0\.0\.1,14330/127.0.0.1,$SQL_PORT/g" -e "s/127\.0\.0\.1:14331/127.0.0.1:$HOST_PORT/g" "$1"; }
relink() { rm -f "$2"; ports "$1" >"$2"; }

dotnet "$SQLDLL" "$SQL_PORT" "$RUN/bq.sqlite" "$ROOT/WebSuite/Setting/BQDatabase.sql" $SAMPLE \
  >"$RUN/sqlserver.log" 2>&1 &
echo $! >>"$RUN/pids"

[ -f "$RUN/accounts.xml" ] || ports "$ROOT/stubs/OnlineHost/Accounts.xml" >"$RUN/accounts.xml"
mono "$HOSTEXE" "$HOST_PORT" "$RUN/accounts.xml" >"$RUN/onlinehost.log" 2>&1 &
echo $! >>"$RUN/pids"

rm -rf "$RUN/site"
cp -rs "$ROOT/WebSuite" "$RUN/site"
cp -rs "$ROOT/BQOWSWebService" "$RUN/site/BQOWS"
relink "$ROOT/WebSuite/Setting/BQWEBIS2011.ini" "$RUN/site/Setting/BQWEBIS2011.ini"
mkdir -p "$RUN/site/Invoices" "$RUN/site/LinkedFiles"   # the folders that the settings' defaults name
relink "$ROOT/BQOWSWebService/web.config" "$RUN/site/BQOWS/web.config"

fastcgi-mono-server4 "/applications=/:$RUN/site/,/BQOWS:$RUN/site/BQOWS/" "/socket=tcp:127.0.0.1:$FCGI_PORT" \
  >"$RUN/fastcgi.log" 2>&1 &
echo $! >>"$RUN/pids"

cat >"$RUN/nginx.conf" <<CONF
daemon off;
pid $RUN/nginx.pid;
error_log $RUN/nginx-error.log;
events {}
http {
  access_log off;
  client_body_temp_path $RUN/tmp;
  fastcgi_temp_path $RUN/tmp;
  server {
    listen 127.0.0.1:$WEB_PORT;
    root $RUN/site;
    location / {
      fastcgi_split_path_info ^(.+?\.svc)(/.*)$;
      include /etc/nginx/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_param PATH_INFO \$fastcgi_path_info;
      fastcgi_index Default.aspx;
      fastcgi_pass 127.0.0.1:$FCGI_PORT;
    }
  }
}
CONF
nginx -c "$RUN/nginx.conf" -p "$RUN" >"$RUN/nginx.log" 2>&1 &
echo $! >>"$RUN/pids"

wait_port "$SQL_PORT"; wait_port "$HOST_PORT"; wait_port "$FCGI_PORT"; wait_port "$WEB_PORT"
# Mono's WCF can lose a request that comes while the service first opens: one request opens it before any client.
exec 3<>/dev/tcp/127.0.0.1/$WEB_PORT && printf 'GET /BQOWS/BQOService.svc/ HTTP/1.0\r\n\r\n' >&3 && cat <&3 >/dev/null; exec 3<&-
echo "Started: http://127.0.0.1:$WEB_PORT/ (service: /BQOWS/BQOService.svc/), SQL Server stand-in 127.0.0.1:$SQL_PORT"
