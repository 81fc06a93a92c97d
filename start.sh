#!/usr/bin/env bash
# Starts the site: the SQL Server stand-in (stubs/SqlServer) on the schema and sample catalog,
# Debian's fastcgi-mono-server4 serving src/, and Debian's nginx on 127.0.0.1. Ctrl-C stops all three.
# Settings: PORT (8080) for the page, FCGI_PORT (9000), DB (the SQLite file; made from
# src/App_Data/schema.sql when it does not exist). The stand-in's port is the one in src/web.config.
set -eu
here=$(cd "$(dirname "$0")" && pwd)
PORT=${PORT:-8080}
FCGI_PORT=${FCGI_PORT:-9000}
DB=${DB:-/tmp/appctrlgrpitem.db}
SQL_PORT=$(grep -o '127\.0\.0\.1,[0-9]*' "$here/src/web.config" | cut -d, -f2)
dotnet build -nologo -v q "$here/src/AppCtrlGrpItem.vbproj" >/dev/null
dotnet build -nologo -v q "$here/stubs/SqlServer/SqlServer.vbproj" >/dev/null

run=$(mktemp -d)
chmod 755 "$run"
pids=()
trap 'kill "${pids[@]}" 2>/dev/null || true; wait; rm -rf "$run"' EXIT
trap 'exit 0' INT TERM
mono "$here/stubs/SqlServer/bin/SqlServer.exe" "$SQL_PORT" "$DB" "$here/src/App_Data/schema.sql" &
pids+=($!)
fastcgi-mono-server4 /applications=/:"$here/src" /socket=tcp:127.0.0.1:"$FCGI_PORT" >"$run/fastcgi.log" 2>&1 &
pids+=($!)
cat >"$run/nginx.conf" <<EOF
daemon off;
pid $run/nginx.pid;
events {}
http {
  access_log off;
  client_body_buffer_size 1m;
  server {
    listen 127.0.0.1:$PORT;
    root $here/src;
    rewrite ^/\$ /Default.aspx last;
    location / {
      fastcgi_pass 127.0.0.1:$FCGI_PORT;
      include /etc/nginx/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_param PATH_INFO "";
    }
  }
}
EOF
nginx -e "$run/error.log" -c "$run/nginx.conf" &
pids+=($!)
echo "http://127.0.0.1:$PORT/"
wait
