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

for project in src/LorveRix.vbproj stubs/Cdo/Cdo.vbproj stubs/SqlServer/SqlServer.vbproj stubs/AcStatement/AcStatement.vbproj; do
  dotnet build "$ROOT/$project" --nologo -v q
done

# Tamper-proof string as GFSBLL.TamperProofStringDecode reads it: base64 of the value, "-",
# base64 of the value's MACTripleDES (key MD5 of the key, zero padding, zero IV).
tamper_proof() {
  local key=$1 value=$2 n pad
  n=$(printf %s "$value" | wc -c)
  pad=$(( (8 - n % 8) % 8 ))
  printf '%s-%s' "$(printf %s "$value" | base64 -w0)" \
    "$( { printf %s "$value"; head -c "$pad" /dev/zero; } |
        openssl enc -des-ede-cbc -K "$(printf %s "$key" | md5sum | cut -c1-32)" -iv 0000000000000000 -nopad |
        tail -c 8 | base64 -w0)"
}

# Web.config reads Local.config over its own appSettings: the SMTP server, and the SQL Server
# stand-in under each connection key the code reads (the fund code, and the two databases of
# redemptions and switches).
connection=$(tamper_proof KBCONSTR "Data Source=127.0.0.1,$SQL_PORT;Initial Catalog=LorveRix;User ID=lorverix;Password=lorverix;Encrypt=false;Enlist=false")
cat > "$ROOT/src/Local.config" <<EOF
<appSettings>
  <add key="Server" value="127.0.0.1" />
  <add key="smtpserverport" value="$SMTP_PORT" />
  <add key="MFS" value="$connection" />
  <add key="KBOLTDBASIAUAT" value="$connection" />
  <add key="KBOLTDBASIA_UAT" value="$connection" />
</appSettings>
EOF

started() { echo "$1" >> "$RUN_DIR/pids"; }

mono "$ROOT/stubs/SqlServer/bin/SqlServer.exe" "$SQL_PORT" "$ROOT/stubs/SqlServer/Seed.xml" > "$SQL_LOG" 2>&1 &
started $!

/usr/bin/python3 -m aiosmtpd -n -l "127.0.0.1:$SMTP_PORT" -c aiosmtpd.handlers.Mailbox "$MAIL_DIR" \
  > "$RUN_DIR/smtp.log" 2>&1 &
started $!

MONO_IOMAP=all fastcgi-mono-server4 "/applications=/:$ROOT/src,/AcStatementService:$ROOT/stubs/AcStatement" "/socket=tcp:127.0.0.1:$FASTCGI_PORT" \
  > "$RUN_DIR/fastcgi.log" 2>&1 &
started $!

# The account-statement stand-in answers at the URL in Web.config's applicationSettings; nginx
# listens on that URL's port too where it isn't HTTP_PORT.
statement_port=$(sed -n 's|.*<value>http://127.0.0.1:\([0-9]*\)/AcStatementService/.*|\1|p' "$ROOT/src/Web.config")
listen="listen 127.0.0.1:$HTTP_PORT;"
[ "$statement_port" = "$HTTP_PORT" ] || listen="$listen listen 127.0.0.1:$statement_port;"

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
    $listen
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
    echo "Mail lands in $MAIL_DIR/new; the SQL Server stand-in logs to $SQL_LOG"
    exit 0
  fi
  sleep 1
done
echo "the service did not answer at $SERVICE_URL; see $RUN_DIR/*.log" >&2
"$ROOT/scripts/stop.sh"
exit 1
