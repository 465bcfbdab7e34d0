#!/bin/bash
# Builds the app, then starts MariaDB with the schema, the FastCGI server and nginx on 127.0.0.1:8080.
set -e
cd "$(dirname "$0")"
dotnet build src/App.vbproj
service mariadb start
mysql -e "CREATE DATABASE IF NOT EXISTS autoprov; CREATE USER IF NOT EXISTS autoprov@'127.0.0.1' IDENTIFIED BY 'autoprov'; GRANT ALL ON autoprov.* TO autoprov@'127.0.0.1'"
mysql autoprov < src/App_Data/schema.sql
while pkill -f fastcgi-mono-server4; do sleep 1; done
nohup fastcgi-mono-server4 /applications=/:$PWD/src/ /socket=tcp:127.0.0.1:9000 > /tmp/fastcgi.log 2>&1 &
cat > /etc/nginx/conf.d/autoprov.conf <<CONF
server {
  listen 127.0.0.1:8080;
  root $PWD/src;
  location / {
    include /etc/nginx/fastcgi_params;
    fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
    fastcgi_param PATH_INFO "";
    fastcgi_pass 127.0.0.1:9000;
  }
}
CONF
nginx -s reload 2>/dev/null || nginx
curl -sf -o /dev/null --retry 60 --retry-all-errors --retry-delay 1 http://127.0.0.1:8080/global/quickvalidation.aspx
