#!/bin/bash
# Serves the outPost site: nginx on 127.0.0.1:PORT in front of fastcgi-mono-server4 on PORT+1.
# Usage: ./serve.sh [SITE_FOLDER] [PORT]   (defaults: the outPost folder beside this script, 8080)
set -e
site=$(realpath "${1:-$(dirname "$0")/outPost}")
port=${2:-8080}
run=$(mktemp -d)
cat > "$run/nginx.conf" <<CONF
user www-data;
daemon off;
pid $run/nginx.pid;
error_log $run/error.log;
events {}
http {
  access_log off;
  server {
    listen 127.0.0.1:$port;
    root $site;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_pass 127.0.0.1:$((port + 1));
    }
  }
}
CONF
export MONO_IOMAP=all
fastcgi-mono-server4 /applications=/:"$site" /socket=tcp:127.0.0.1:$((port + 1)) &
nginx -c "$run/nginx.conf" &
trap 'kill $(jobs -p) 2>/dev/null; rm -rf "$run"' EXIT
trap 'exit 0' TERM INT
echo "outPost: http://127.0.0.1:$port/"
wait
