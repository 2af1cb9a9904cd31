#!/usr/bin/env bash
# Serves a folder as an ASP.NET site on 127.0.0.1 with Debian's nginx in front of
# fastcgi-mono-server4, until stopped (Ctrl-C or SIGTERM); both servers stop with it.
# Usage: serve-site.sh SITE_DIR PORT [FASTCGI_PORT]   (FASTCGI_PORT defaults to PORT+1)
set -eu
site=$(cd "$1" && pwd)
port=$2
fcgi_port=${3:-$((port + 1))}
run=$(mktemp -d)
chmod 755 "$run"
cat > "$run/nginx.conf" <<CONF
daemon off;
pid $run/nginx.pid;
error_log $run/error.log;
events {}
http {
  access_log off;
  client_body_temp_path $run/body;
  fastcgi_temp_path $run/fastcgi;
  proxy_temp_path $run/proxy;
  uwsgi_temp_path $run/uwsgi;
  scgi_temp_path $run/scgi;
  server {
    listen 127.0.0.1:$port;
    root $site;
    index Default.aspx;
    location / {
      fastcgi_pass 127.0.0.1:$fcgi_port;
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
    }
  }
}
CONF
pids=()
stop() { kill "${pids[@]}" 2>/dev/null || true; wait 2>/dev/null || true; rm -rf "$run"; }
trap stop EXIT
trap 'exit 0' INT TERM
fastcgi-mono-server4 /applications=/:"$site" /socket=tcp:127.0.0.1:"$fcgi_port" &
pids+=($!)
nginx -c "$run/nginx.conf" -e "$run/error.log" &
pids+=($!)
echo "Serving $site at http://127.0.0.1:$port/"
wait
