#!/usr/bin/env bash
# Builds LorveRix and its stand-ins, starts them on 127.0.0.1 and prints the service URL.
# Its ports and folders are the settings in scripts/settings.sh. scripts/stop.sh ends what it started.
set -euo pipefail
source "$(dirname "$0")/settings.sh"

if [ -s "$RUN_DIR/pids" ]; then
  echo "already started (see $RUN_DIR/pids); run scripts/stop.sh first" >&2
  exit 1
fi
mkdir -p "$RUN_DIR/nginx"

dotnet build "$ROOT/src/LorveRix.vbproj" --nologo -v q

cat > "$ROOT/src/Local.config" <<EOF
<appSettings>
  <add key="Server" value="127.0.0.1" />
  <add key="smtpserverport" value="$SMTP_PORT" />
</appSettings>
EOF

started() { echo "$1" >> "$RUN_DIR/pids"; }

/usr/bin/python3 -m aiosmtpd -n -l "127.0.0.1:$SMTP_PORT" -c aiosmtpd.handlers.Mailbox "$MAIL_DIR" \
  > "$RUN_DIR/smtp.log" 2>&1 &
started $!

MONO_IOMAP=all fastcgi-mono-server4 "/applications=/:$ROOT/src" "/socket=tcp:127.0.0.1:$FASTCGI_PORT" \
  > "$RUN_DIR/fastcgi.log" 2>&1 &
started $!

cat > "$RUN_DIR/nginx/nginx.conf" <<EOF
daemon off;
pid $RUN_DIR/nginx/nginx.pid;
error_log $RUN_DIR/nginx/error.log;
events {}
http {
  access_log $RUN_DIR/nginx/access.log;
  client_body_temp_path $RUN_DIR/nginx/body;
  fastcgi_temp_path $RUN_DIR/nginx/fastcgi;
  proxy_temp_path $RUN_DIR/nginx/proxy;
  uwsgi_temp_path $RUN_DIR/nginx/uwsgi;
  scgi_temp_path $RUN_DIR/nginx/scgi;
  server {
    listen 127.0.0.1:$HTTP_PORT;
    root $ROOT/src;
    location / {
      fastcgi_pass 127.0.0.1:$FASTCGI_PORT;
      include /etc/nginx/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
    }
  }
}
EOF
nginx -c "$RUN_DIR/nginx/nginx.conf" -p "$RUN_DIR/nginx" > "$RUN_DIR/nginx/stdout.log" 2>&1 &
started $!

for _ in $(seq 1 120); do
  if curl -sf "$SERVICE_URL/Add?i=1&j=1" 2>/dev/null | grep -q '>2<'; then
    echo "LorveRix is up: $SERVICE_URL"
    echo "Mail lands in $MAIL_DIR/new"
    exit 0
  fi
  sleep 1
done
echo "the service did not answer at $SERVICE_URL; see $RUN_DIR/*.log" >&2
"$ROOT/scripts/stop.sh"
exit 1
