#!/bin/bash
# Builds the site, creates its database from App_Data/Schema.sql when the file is missing, and serves it on
# http://127.0.0.1:$PORT (default 8080) through fastcgi-mono-server4 and nginx until stopped (Ctrl-C).
# SITE (default src) is the folder to serve; NOBUILD=1 skips the build.
set -e
cd "$(dirname "$0")"
SITE=$(realpath "${SITE:-src}")
PORT=${PORT:-8080}
[ -n "$NOBUILD" ] || dotnet build src/App.vbproj -nologo -v q
[ -f "$SITE/App_Data/Insurance.db" ] || sqlite3 "$SITE/App_Data/Insurance.db" < "$SITE/App_Data/Schema.sql"
export MONO_IOMAP=all
RUN=$(mktemp -d)
cat > "$RUN/nginx.conf" <<CONF
worker_processes 1;
pid $RUN/nginx.pid;
error_log $RUN/error.log;
events { worker_connections 64; }
http {
  access_log off;
  server {
    listen 127.0.0.1:$PORT;
    root $SITE;
    location / {
      fastcgi_pass 127.0.0.1:$((PORT + 1000));
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
    }
  }
}
CONF
trap 'kill $(jobs -p) 2>/dev/null' EXIT
fastcgi-mono-server4 /applications=/:"$SITE" /socket=tcp:127.0.0.1:$((PORT + 1000)) &
nginx -c "$RUN/nginx.conf" -g 'daemon off;' &
echo "Serving $SITE on http://127.0.0.1:$PORT/InsPrintPreview.aspx"
wait
