#!/bin/bash
# Builds, starts, stops and tests the site: PostgreSQL 15 (private cluster) <- SQL Server stand-in <- fastcgi-mono-server4 <- nginx.
# Usage: ./run.sh build | start | stop | test      (runtime files, PIDs and logs go to .run/)
cd "$(dirname "$0")" || exit 1
ROOT=$PWD RUN=$PWD/.run PGBIN=/usr/lib/postgresql/15/bin
URL=http://127.0.0.1:8080/stubs/SignIn/FrmSignIn.aspx

wait_port() { # port seconds
  for _ in $(seq "$2"); do (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null && return 0; sleep 1; done
  echo "port $1 does not answer; see $RUN/*.log" >&2; return 1
}

build() {
  dotnet build src/UIActProdPayWeb.vbproj && dotnet build stubs/SqlServer/SqlServer.vbproj
}

start() {
  stop; mkdir -p "$RUN"
  if [ ! -d "$RUN/pg" ]; then
    mkdir "$RUN/pg" && chown postgres: "$RUN/pg" && chmod 700 "$RUN/pg"
    runuser -u postgres -- "$PGBIN/initdb" -D "$RUN/pg" -U postgres -E UTF8 --locale=C.UTF-8 --auth=trust >"$RUN/initdb.log" || return 1
  fi
  runuser -u postgres -- "$PGBIN/pg_ctl" -D "$RUN/pg" -l "$RUN/pg/server.log" -w \
    -o "-h 127.0.0.1 -p 5433 -k $RUN/pg" start >/dev/null || return 1
  wait_port 5433 30 || return 1
  nohup dotnet stubs/SqlServer/bin/SqlServer.dll --port 14330 --pg "Host=127.0.0.1;Port=5433;Username=postgres" \
    --load db/schema.sql --load db/data.sql >"$RUN/sqlserver.log" 2>&1 &
  echo $! >"$RUN/sqlserver.pid"
  wait_port 14330 60 || return 1
  MONO_IOMAP=all nohup fastcgi-mono-server4 /applications=/:"$ROOT"/ /socket=tcp:127.0.0.1:9001 >"$RUN/fastcgi.log" 2>&1 &
  echo $! >"$RUN/fastcgi.pid"
  wait_port 9001 30 || return 1
  cat >"$RUN/nginx.conf" <<EOF
pid $RUN/nginx.pid;
error_log $RUN/nginx-error.log;
events {}
http {
  access_log $RUN/nginx-access.log;
  server {
    listen 127.0.0.1:8080;
    root $ROOT;
    rewrite ^/UI\.ActReports\.Web/(.*)\$ /stubs/UI.ActReports.Web/\$1 last;
    location ~ /\. { deny all; }
    location / {
      fastcgi_pass 127.0.0.1:9001;
      include /etc/nginx/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_param PATH_INFO "";
    }
  }
}
EOF
  nginx -p "$RUN" -c "$RUN/nginx.conf" -e "$RUN/nginx-error.log" || return 1
  wait_port 8080 10 || return 1
  echo "Sign in at $URL"
}

stop() {
  [ -f "$RUN/nginx.pid" ] && kill "$(cat "$RUN/nginx.pid")" 2>/dev/null
  for p in fastcgi sqlserver; do
    [ -f "$RUN/$p.pid" ] && kill "$(cat "$RUN/$p.pid")" 2>/dev/null; rm -f "$RUN/$p.pid"
  done
  [ -f "$RUN/pg/postmaster.pid" ] && runuser -u postgres -- "$PGBIN/pg_ctl" -D "$RUN/pg" -m fast -w stop >/dev/null
  return 0
}

case "$1" in
  build) build ;;
  start) start || { stop; exit 1; } ;;
  stop) stop ;;
  test)
    stop; rm -rf "$RUN/pg"   # the tests start from the seed data
    build && start || { stop; exit 1; }
    dotnet test tests/; rc=$?
    stop; exit $rc ;;
  *) echo "usage: $0 build|start|stop|test" >&2; exit 2 ;;
esac
