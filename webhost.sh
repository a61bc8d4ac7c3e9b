#!/bin/bash
# Starts or stops the suite's web host on this machine: fastcgi-mono-server4 behind nginx on 127.0.0.1
# (Debian's xsp4 is broken with Mono 6.8). Usage: ./webhost.sh start|stop
# Settings (environment): PEACH_PORT   HTTP port on 127.0.0.1 (default 8080)
#                         PEACH_DATA   data folder with pbs.mdb, pbz.mdb ... (default <repo>/run/data)
#                         PEACH_RUN    where the sites, logs and pid files go (default <repo>/run/web)
set -e
ROOT=$(cd "$(dirname "$0")" && pwd)
PORT=${PEACH_PORT:-8080}
FCGI_PORT=${PEACH_FCGI_PORT:-$((PORT + 1))}
DATA=${PEACH_DATA:-$ROOT/run/data}
RUN=${PEACH_RUN:-$ROOT/run/web}

# One line per web application: virtual path, folder of its markup/web.config, folder of its built dlls (copied to bin/).
APPS=(
  "/peachonline 013_PeachOnlineServer/src/site 013_PeachOnlineServer/src/bin/Debug"
  "/peachreport 008_FentaZa/src/site 008_FentaZa/src/bin/Debug"
  "/peachonlineserver stubs/SyncServer/site stubs/SyncServer/bin/Debug"
  "/weldaren stubs/WeldaRenServer/site stubs/WeldaRenServer/bin/Debug"
  "/ftpzip 004_FTPZip/src/site 004_FTPZip/src/bin/Debug"
  "/updates stubs/UpdateServer stubs/UpdateServer"
  "/renneza 006_DrariLor/src/site 006_DrariLor/src/bin/Debug"
  "/catalogue stubs/CatalogueServer/site stubs/CatalogueServer/bin/Debug"
)

stop() {
  for p in nginx fastcgi; do
    if [ -f "$RUN/$p.pid" ]; then kill "$(cat "$RUN/$p.pid")" 2>/dev/null || true; rm -f "$RUN/$p.pid"; fi
  done
}

start() {
  stop
  mkdir -p "$RUN/sites" "$RUN/nginx"
  # a new data folder is made from the schema (011_QuasaNo/src/Database)
  [ -f "$DATA/pbs.mdb" ] || sh "$ROOT/011_QuasaNo/src/Database/mkdata.sh" "$DATA"
  local apps="" first=""
  for line in "${APPS[@]}"; do
    read -r vpath markup dlls <<< "$line"
    local site="$RUN/sites$vpath"
    rm -rf "$site"; mkdir -p "$site/bin"
    cp -r "$ROOT/$markup/." "$site/"
    # the report pages read ./reports/peachrpt.mdb (the site's Reports folder)
    [ -d "$site/Reports" ] && [ ! -f "$site/Reports/peachrpt.mdb" ] && sqlite3 "$site/Reports/peachrpt.mdb" < "$ROOT/011_QuasaNo/src/Database/peachrpt.sql"
    cp -r "$ROOT/$dlls/." "$site/bin/"
    ln -sfn "$DATA" "$site/database"                  # the code's ./database folder
    ln -sfn "$DATA/pbsusers.mdb" "$site/pbsusers.mdb" # the sign-in database, read from the application folder
    [ -f "$site/web.config" ] && sed -i "s/127.0.0.1:8080/127.0.0.1:$PORT/g" "$site/web.config"  # settings naming this web host
    echo "$DATA" > "$site/dbConnection.ini"          # the code's data folder setting
    echo "$DATA" > "$site/renneza.ini"               # 006's data folder setting
    [ -f "$site/key.pbs" ] || : > "$site/key.pbs"    # the daily token file: its presence turns the &key= check on
    apps="$apps${apps:+,}$vpath:$site"
    first=${first:-$site}
  done
  # one installed server keeps one report snapshot: 013 (DBVersion12.ini) opens ./reports/12/peachrpt.mdb, 008 its Reports/peachrpt.mdb
  mkdir -p "$RUN/sites/peachonline/reports/12"
  ln -sfn "$RUN/sites/peachreport/Reports/peachrpt.mdb" "$RUN/sites/peachonline/reports/12/peachrpt.mdb"
  # 001 downloads http://{HostIP}/peachonline/data/peachpro.zip from the sync server's data folder
  ln -sfn "$ROOT/stubs/SyncServer/data" "$RUN/sites/peachonline/data"
  cat > "$RUN/nginx/nginx.conf" <<CONF
worker_processes 1;
pid $RUN/nginx.pid;
error_log $RUN/nginx/error.log;
events { worker_connections 64; }
http {
  access_log $RUN/nginx/access.log;
  client_body_temp_path $RUN/nginx/body;
  fastcgi_temp_path $RUN/nginx/fastcgi;
  proxy_temp_path $RUN/nginx/proxy;
  uwsgi_temp_path $RUN/nginx/uwsgi;
  scgi_temp_path $RUN/nginx/scgi;
  client_max_body_size 100m;
  server {
    listen 127.0.0.1:$PORT;
    root $RUN/sites;
    # the licence server (a stand-in): it refuses every licence refresh
    location /licence/ { return 200 "!Licence refused"; }
    location / {
      fastcgi_pass 127.0.0.1:$FCGI_PORT;
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_read_timeout 600;
    }
  }
}
CONF
  export PATH="$ROOT/stubs/Vbnc:$PATH"   # vbnc for 011's checkformuladx (Mono's VB CodeDom)
  (cd "$first" && exec nohup fastcgi-mono-server4 /applications="$apps" /socket=tcp:127.0.0.1:$FCGI_PORT \
      > "$RUN/fastcgi.log" 2>&1 &)
  nginx -c "$RUN/nginx/nginx.conf" -p "$RUN/nginx" -g "user $(id -un);"
  for i in $(seq 1 120); do
    # mono re-executes itself, so the server's pid is taken from its listening socket
    [ -f "$RUN/fastcgi.pid" ] || ss -ltnpH "sport = :$FCGI_PORT" | grep -o 'pid=[0-9]*' | head -1 | cut -d= -f2 > "$RUN/fastcgi.pid.tmp" && [ -s "$RUN/fastcgi.pid.tmp" ] && mv "$RUN/fastcgi.pid.tmp" "$RUN/fastcgi.pid"
    [ "$(curl -s -o /dev/null -w "%{http_code}" "http://127.0.0.1:$PORT/peachonline/peachonlineserver.aspx")" = 200 ] && { echo "web host on http://127.0.0.1:$PORT"; return 0; }
    sleep 1
  done
  echo "web host did not answer; see $RUN/fastcgi.log" >&2; return 1
}

case "$1" in
  start) start ;;
  stop) stop ;;
  *) echo "usage: $0 start|stop" >&2; exit 2 ;;
esac
