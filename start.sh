#!/usr/bin/env bash
# Builds the page and serves it with fastcgi-mono-server4 behind nginx on 127.0.0.1.
# Usage: ./start.sh [port] [data folder]  (port also from WEBMAIL_PORT; defaults 8080 and run/data)
# A new data folder gets the stand-ins' seed data from stubs/seed; the token map and the registry
# value "Application Directory" (a Mono registry kept in <data>/registry) are set at every start.
set -euo pipefail
here="$(cd "$(dirname "$0")" && pwd)"
port="${1:-${WEBMAIL_PORT:-8080}}"
mkdir -p "${2:-$here/run/data}"
data="$(cd "${2:-$here/run/data}" && pwd)"
host="$data/.host"

dotnet build "$here/src" -nologo -v q -clp:ErrorsOnly
[ -e "$data/addressmap.txt" ] || cp -r "$here/stubs/seed/." "$data/"
cp "$here/src/Webmail-pelvezo.net-tokens-en.map" "$data/"
mkdir -p "$data/registry/LocalMachine/software/cylatia/cylatia" "$host"
printf '<values>\n<value name="Application Directory" type="string">%s</value>\n</values>\n' "$data" \
  > "$data/registry/LocalMachine/software/cylatia/cylatia/values.xml"
export MONO_REGISTRY_PATH="$data/registry"

cat > "$host/nginx.conf" <<CONF
$( [ "$(id -u)" = 0 ] && echo "user root;" )
worker_processes 1;
pid $host/nginx.pid;
error_log $host/nginx-error.log;
events { worker_connections 64; }
http {
  access_log off;
  client_body_temp_path $host/body;
  fastcgi_temp_path $host/fastcgi;
  proxy_temp_path $host/proxy;
  uwsgi_temp_path $host/uwsgi;
  scgi_temp_path $host/scgi;
  server {
    listen 127.0.0.1:$port;
    root $here/src;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_param PATH_INFO "";
      fastcgi_param HTTP_HOST \$http_host;
      fastcgi_pass unix:$host/fastcgi.sock;
    }
  }
}
CONF

rm -f "$host/fastcgi.sock"
fastcgi-mono-server4 --applications=/:"$here/src" --socket=unix:"$host/fastcgi.sock" &
fastcgi=$!
nginx -c "$host/nginx.conf" -g "daemon off;" &
nginx=$!
trap 'kill $fastcgi $nginx 2>/dev/null; wait' EXIT INT TERM
echo "Serving http://127.0.0.1:$port/default.aspx (data: $data)"
wait -n
