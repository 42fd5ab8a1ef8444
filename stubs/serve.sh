#!/usr/bin/env bash
# Stand-in for IIS: serves the site folder SITE_DIR on 127.0.0.1:PORT with fastcgi-mono-server4 behind
# nginx, in the foreground, and stops both when it ends (Ctrl+C or kill).
# Usage: stubs/serve.sh SITE_DIR PORT
# It runs from SITE_DIR/../run (ignored by git), where the site's relative file names land.
set -eu
site=$(cd "$1" && pwd)
port=$2
backend=$((port + 1000))
work=$(dirname "$site")/run
mkdir -p "$work/\"/Smart"
cd "$work"
# Stand-in for the encoder that Speech.aspx starts as "\Smart\lame.exe": Mono looks for this literal
# name in the working folder, then runs "/Smart/lame.exe" (in a folder named "), so both are Debian's lame.
ln -sf "$(command -v lame)" '"\Smart\lame.exe"'
ln -sf "$(command -v lame)" '"/Smart/lame.exe"'
conf=$(mktemp -d)
cat > "$conf/nginx.conf" <<EOF
daemon off;
pid $conf/nginx.pid;
error_log stderr;
events {}
http {
  access_log off;
  server {
    listen 127.0.0.1:$port;
    root $site;
    location / {
      fastcgi_pass 127.0.0.1:$backend;
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
    }
  }
}
EOF
stop() { kill $(jobs -p) 2>/dev/null || true; wait || true; rm -rf "$conf"; }
trap stop EXIT
trap exit INT TERM
fastcgi-mono-server4 /applications=/:"$site" /socket=tcp:127.0.0.1:$backend &
nginx -e stderr -c "$conf/nginx.conf" &
wait -n
