#!/usr/bin/env bash
# Starts the page in its host: nginx on 127.0.0.1:$PORT (8080) hands the requests to fastcgi-mono-server4 on $FCGI_PORT (9000).
# Builds the project when src/bin has no DLL, and the database from src/App_Data/samm.sql when it is absent.
set -e
cd "$(dirname "$0")"
top=$PWD
PORT=${PORT:-8080}
FCGI_PORT=${FCGI_PORT:-9000}
[ -f src/bin/sammweb.dll ] || dotnet build src/sammweb.vbproj
[ -f src/App_Data/samm.db ] || sqlite3 src/App_Data/samm.db < src/App_Data/samm.sql
run=$top/.run/$PORT
mkdir -p "$run"
cat > "$run/nginx.conf" <<CONF
daemon off;
pid $run/nginx.pid;
error_log $run/error.log;
events {}
http {
  include /etc/nginx/mime.types;
  access_log off;
  client_body_buffer_size 1m;
  client_body_temp_path $run; proxy_temp_path $run; fastcgi_temp_path $run; uwsgi_temp_path $run; scgi_temp_path $run;
  server {
    listen 127.0.0.1:$PORT;
    root $top/src;
    location / {
      fastcgi_pass 127.0.0.1:$FCGI_PORT;
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
    }
  }
}
CONF
trap 'kill 0' EXIT
PATH=$top/stubs:$PATH MONO_IOMAP=all fastcgi-mono-server4 /applications=/:$top/src /socket=tcp:127.0.0.1:$FCGI_PORT > "$run/mono.log" 2>&1 &
nginx -c "$run/nginx.conf" &
echo "Open http://127.0.0.1:$PORT/doc_quienPaga.aspx?d=1"
wait
