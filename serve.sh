#!/bin/bash
# serve.sh <folder> <port>: serves the ASP.NET application in <folder> at http://127.0.0.1:<port>/
# (Debian's nginx in front of Debian's mono-fastcgi-server4) until stopped with Ctrl-C or SIGTERM.
# Pages, controls, web services and handlers go to Mono; other files are served as they are.
if [ $# -ne 2 ] || [ ! -d "$1" ]; then echo "usage: $0 <application folder> <port>" >&2; exit 2; fi
app=$(cd "$1" && pwd)
port=$2
export MONO_IOMAP=all
run=$(mktemp -d /tmp/serve.XXXXXX)
cat > "$run/nginx.conf" <<CONF
daemon off;
master_process off;
pid $run/nginx.pid;
error_log stderr;
events {}
http {
  include /etc/nginx/mime.types;
  access_log off;
  client_body_temp_path $run/body;
  fastcgi_temp_path $run/fastcgi;
  proxy_temp_path $run/proxy;
  scgi_temp_path $run/scgi;
  uwsgi_temp_path $run/uwsgi;
  server {
    listen 127.0.0.1:$port;
    root $app;
    index index.html Default.aspx default.aspx;
    location ~ \.(aspx|ascx|asmx|asax|ashx|axd)(/|\$) {
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_pass unix:$run/fastcgi.sock;
    }
  }
}
CONF
fastcgi-mono-server4 --applications=/:"$app" --socket=unix:"$run/fastcgi.sock" &
mono=$!
nginx -p "$run" -c "$run/nginx.conf" -e stderr &
web=$!
stop() { kill $web $mono 2>/dev/null; wait; rm -rf "$run"; }
trap 'stop; exit 0' INT TERM
echo "Serving $app at http://127.0.0.1:$port/ (Ctrl-C stops)"
wait -n
stop
exit 1
