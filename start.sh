#!/usr/bin/env bash
# Builds dorverex and serves src/Dakapo.asmx at http://127.0.0.1:$PORT (default 8080):
# nginx hands the requests to fastcgi-mono-server4 on 127.0.0.1:$FASTCGI_PORT (default 9000).
set -e
PORT=${PORT:-8080}
FASTCGI_PORT=${FASTCGI_PORT:-9000}
cd "$(dirname "$0")/src"
dotnet build -nologo -v quiet -clp:ErrorsOnly
mkdir -p App_Data/Log/Fehler App_Data/Log/In App_Data/Log/Out App_Data/Log/Beobachtung
[ -f App_Data/Dakapo.db ] || sqlite3 App_Data/Dakapo.db < Dakapo.sql
cat > App_Data/nginx.conf <<CONF
pid nginx.pid;
error_log error.log;
events {}
http {
  access_log off;
  server {
    listen 127.0.0.1:$PORT;
    root $PWD;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_pass 127.0.0.1:$FASTCGI_PORT;
    }
  }
}
CONF
nginx -p "$PWD/App_Data" -c nginx.conf
trap 'nginx -p "$PWD/App_Data" -c nginx.conf -s stop' EXIT
MONO_IOMAP=all fastcgi-mono-server4 /applications=/:"$PWD" /socket=tcp:127.0.0.1:$FASTCGI_PORT
