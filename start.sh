#!/bin/bash
# Builds the solution and starts the shop on 127.0.0.1: nginx in front of fastcgi-mono-server4,
# the mail stand-in (aiosmtpd, keeping each message in a Maildir) and the licence service's stand-in.
# Settings come from the environment: PORT (8080), WEBROOT, RUN (pids, logs, mail), MAIL_HOST,
# LICENCE_PORT; NO_BUILD=1 skips the build. Stop with ./stop.sh (same RUN).
set -e
ROOT=$(cd "$(dirname "$0")" && pwd)
WEBROOT=${WEBROOT:-$ROOT/RainbowCart/src}
PORT=${PORT:-8080}
FCGI_PORT=${FCGI_PORT:-$((PORT + 1000))}
RUN=${RUN:-$ROOT/.run}
MAIL_HOST=${MAIL_HOST:-127.0.0.1}
LICENCE_PORT=${LICENCE_PORT:-8091}
"$ROOT/setup.sh"
if [ -z "$NO_BUILD" ]; then
  dotnet build "$ROOT/RainbowCart/src/RainbowCart.vbproj" -nologo -v q
fi
mkdir -p "$RUN/mail/cur" "$RUN/mail/new" "$RUN/mail/tmp" "$RUN/nginx"
DB="$WEBROOT/App_Data/my#shop.mdb"
[ -f "$DB" ] || sqlite3 "$DB" < "$WEBROOT/App_Data/schema.sql"

listening() { (exec 3<>"/dev/tcp/$1/$2") 2>/dev/null; }
if ! listening "$MAIL_HOST" 25; then
  setsid /usr/bin/python3 -m aiosmtpd -n -l "$MAIL_HOST:25" -c aiosmtpd.handlers.Mailbox "$RUN/mail" \
    >"$RUN/smtp.log" 2>&1 & echo $! >"$RUN/smtp.pid"
fi
if ! listening 127.0.0.1 "$LICENCE_PORT"; then
  setsid /usr/bin/python3 "$ROOT/stubs/licence/licence_service.py" "$LICENCE_PORT" \
    >"$RUN/licence.log" 2>&1 & echo $! >"$RUN/licence.pid"
fi
setsid fastcgi-mono-server4 "/applications=/:$WEBROOT/" "/socket=tcp:127.0.0.1:$FCGI_PORT" \
  >"$RUN/fastcgi.log" 2>&1 & echo $! >"$RUN/fastcgi.pid"
cat >"$RUN/nginx/nginx.conf" <<CONF
user root;
worker_processes 1;
pid $RUN/nginx/nginx.pid;
error_log $RUN/nginx/error.log;
events { worker_connections 64; }
http {
  access_log off;
  client_body_temp_path $RUN/nginx; fastcgi_temp_path $RUN/nginx;
  proxy_temp_path $RUN/nginx; uwsgi_temp_path $RUN/nginx; scgi_temp_path $RUN/nginx;
  client_max_body_size 20m;
  server {
    listen 127.0.0.1:$PORT;
    root $WEBROOT;
    index default.aspx;
    location / {
      fastcgi_pass 127.0.0.1:$FCGI_PORT;
      include /etc/nginx/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_param PATH_INFO "";
    }
  }
}
CONF
nginx -c "$RUN/nginx/nginx.conf" -p "$RUN/nginx"
for i in $(seq 1 120); do
  if curl -sf -o /dev/null "http://127.0.0.1:$PORT/verifycode.aspx"; then
    echo "RainbowCart is running at http://127.0.0.1:$PORT/ (admin: http://127.0.0.1:$PORT/admin/admin_login.aspx); mail lands in $RUN/mail/new"
    exit 0
  fi
  sleep 1
done
echo "RainbowCart did not answer; see $RUN/fastcgi.log" >&2
exit 1
