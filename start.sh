#!/usr/bin/env bash
# Builds WebControlsTest, the controls' example, and serves it on 127.0.0.1:$PORT with Mono's
# FastCGI server behind nginx (Debian's stand-ins for IIS). Ending this script ends both.
# APPS may add more applications as "/vpath/:folder,..." (the tests serve their pages that way).
set -euo pipefail
cd "$(dirname "$0")"
PORT=${PORT:-8080}
FASTCGI_PORT=${FASTCGI_PORT:-9000}

# Installs the Debian packages named that are missing.
need_packages() {
  local missing=()
  for p in "$@"; do dpkg -s "$p" >/dev/null 2>&1 || missing+=("$p"); done
  if [ ${#missing[@]} -gt 0 ]; then
    apt-get update -q >/dev/null
    DEBIAN_FRONTEND=noninteractive apt-get install -y -q --no-install-recommends "${missing[@]}" >/dev/null
  fi
}
# Returns once something answers on 127.0.0.1:$1.
wait_for_port() {
  for _ in $(seq 120); do (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null && return 0; sleep 0.5; done
  echo "nothing answers on port $1" >&2; return 1
}
[ "${BASH_SOURCE[0]}" = "$0" ] || return 0  # sourced for the functions above

need_packages mono-complete mono-fastcgi-server4 nginx-light libgdiplus
dotnet build -nologo -v q WebControlsTest/src/WebControlsTest.vbproj >/dev/null
app=$PWD/WebControlsTest/src
run=$(mktemp -d)
trap 'kill $(jobs -p) 2>/dev/null; wait; rm -rf "$run"' EXIT
trap 'exit 0' INT TERM

cat > "$run/nginx.conf" <<CONF
daemon off;
user root;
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
    listen 127.0.0.1:$PORT;
    root $app;
    location / {
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_pass 127.0.0.1:$FASTCGI_PORT;
    }
  }
}
CONF
fastcgi-mono-server4 "/applications=/:$app${APPS:+,$APPS}" "/socket=tcp:127.0.0.1:$FASTCGI_PORT" &
wait_for_port "$FASTCGI_PORT"
nginx -c "$run/nginx.conf" &
wait_for_port "$PORT"
echo "WebControlsTest: http://127.0.0.1:$PORT/webform2.aspx"
wait
