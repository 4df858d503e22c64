#!/bin/sh
# Serves the built site (001_GARTANO/src) at / and the calendar example at /calendar/ on
# 127.0.0.1:<port>: nginx in front of fastcgi-mono-server4. Usage: scripts/serve.sh [port] [run folder]
# Runs in the foreground until stopped; the run folder holds sockets, logs and temp files.
port=${1:-${PORT:-8080}}
run=${2:-$(mktemp -d)}
root=$(cd "$(dirname "$0")/.." && pwd)
site=$root/001_GARTANO/src
example=$root/002_DrameTecCalendar/example
mkdir -p "$run/tmp"
rm -f "$run/fcgi.sock"
cat > "$run/nginx.conf" <<CONF
daemon off;
user root;
worker_processes 1;
pid $run/nginx.pid;
error_log $run/nginx-error.log;
events {}
http {
  access_log off;
  client_max_body_size 100m;
  client_body_temp_path $run/tmp/body;
  fastcgi_temp_path $run/tmp/fastcgi;
  proxy_temp_path $run/tmp/proxy;
  uwsgi_temp_path $run/tmp/uwsgi;
  scgi_temp_path $run/tmp/scgi;
  server {
    listen 127.0.0.1:$port;
    root $site;
    location ~ ^/calendar(/.*)?\$ {
      include /etc/nginx/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME $example\$1;
      fastcgi_param PATH_INFO "";
      fastcgi_pass unix:$run/fcgi.sock;
    }
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_param PATH_INFO "";
      fastcgi_pass unix:$run/fcgi.sock;
    }
  }
}
CONF
export MONO_IOMAP=all TMPDIR="$run/tmp" PATH="$root/stubs:$PATH"
fastcgi-mono-server4 --applications=/:"$site",/calendar:"$example" --socket=unix --filename="$run/fcgi.sock" \
  > "$run/mono.log" 2>&1 &
mono=$!
nginx -c "$run/nginx.conf" -p "$run" &
web=$!
echo "$mono $web" > "$run/pids"
trap 'kill $mono $web 2>/dev/null' EXIT INT TERM
echo "Serving http://127.0.0.1:$port/login.aspx and http://127.0.0.1:$port/calendar/ (logs in $run)"
wait $web
