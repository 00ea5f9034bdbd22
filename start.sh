#!/usr/bin/env bash
# Builds the site, then serves src/ on 127.0.0.1 with nginx and fastcgi-mono-server4 until stopped.
# Settings (environment): PORT (8080), FCGI_PORT (9000), RUN_DIR (.run: logs, temp files, pid),
# CYLATIA_DATA (the mail server's data folder; by default RUN_DIR/data, copied from stubs/data on
# the first start), NO_BUILD=1 to skip the build.
set -euo pipefail
root=$(cd "$(dirname "$0")" && pwd)
port=${PORT:-8080}
fcgi_port=${FCGI_PORT:-9000}
run=${RUN_DIR:-$root/.run}
export CYLATIA_DATA=${CYLATIA_DATA:-$run/data}
export MONO_IOMAP=all

if [ "${NO_BUILD:-}" != 1 ]; then
  dotnet build "$root/src/CylaTiaClientsWebMailMobile.vbproj" -nologo -v quiet -clp:ErrorsOnly
fi
mkdir -p "$run/tmp"
[ -d "$CYLATIA_DATA" ] || cp -r "$root/stubs/data" "$CYLATIA_DATA"

cat > "$run/nginx.conf" <<EOF
daemon off;
pid $run/nginx.pid;
error_log $run/nginx-error.log;
events {}
http {
  access_log $run/nginx-access.log;
  client_body_temp_path $run/tmp/body;
  fastcgi_temp_path $run/tmp/fastcgi;
  proxy_temp_path $run/tmp/proxy;
  uwsgi_temp_path $run/tmp/uwsgi;
  scgi_temp_path $run/tmp/scgi;
  client_max_body_size 20m;
  server {
    listen 127.0.0.1:$port;
    root $root/src;
    rewrite ^/$ /default.aspx last;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_pass 127.0.0.1:$fcgi_port;
    }
  }
}
EOF

trap 'kill $(jobs -p) 2>/dev/null || true' EXIT INT TERM
fastcgi-mono-server4 /applications=/:"$root/src" /socket=tcp:127.0.0.1:"$fcgi_port" > "$run/mono.log" 2>&1 &
nginx -c "$run/nginx.conf" &
echo "Serving http://127.0.0.1:$port/ (data: $CYLATIA_DATA)"
wait
