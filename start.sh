#!/bin/sh
# Serves src/ on http://127.0.0.1:$PORT (default 8080): nginx in front of Mono's FastCGI server
# on $PORT+1. Build first (dotnet build src/VB.vbproj). Stops on Ctrl-C or TERM.
PORT=${PORT:-8080}
FCGI=$((PORT + 1))
cd "$(dirname "$0")/src" || exit 1
[ -f archive.mdb ] || sqlite3 archive.mdb < archive.sql
RUN=$(mktemp -d)
cat > "$RUN/nginx.conf" <<CONF
daemon off; user root; pid $RUN/nginx.pid; error_log $RUN/error.log;
events {}
http {
  access_log off; client_max_body_size 4m;
  client_body_temp_path $RUN/body; fastcgi_temp_path $RUN/fastcgi; proxy_temp_path $RUN/proxy;
  uwsgi_temp_path $RUN/uwsgi; scgi_temp_path $RUN/scgi;
  server {
    listen 127.0.0.1:$PORT; root $PWD;
    location / {
      include /etc/nginx/fastcgi_params; fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_pass 127.0.0.1:$FCGI;
    }
  }
}
CONF
MONO_IOMAP=all fastcgi-mono-server4 /applications=/:"$PWD" /socket=tcp:127.0.0.1:$FCGI & F=$!
nginx -p "$RUN" -c "$RUN/nginx.conf" & N=$!
trap 'kill $F $N; rm -rf "$RUN"; exit' INT TERM
wait
