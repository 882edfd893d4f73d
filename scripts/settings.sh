# Ports and folders of a local run, shared by start.sh, stop.sh and test.sh.
# Each is a setting: override it from the environment. All listen on 127.0.0.1.
ROOT=$(cd "$(dirname "${BASH_SOURCE[0]}")/.." && pwd)
HTTP_PORT=${HTTP_PORT:-8471}          # nginx: the service and the account-statement stand-in
FASTCGI_PORT=${FASTCGI_PORT:-9471}    # fastcgi-mono-server4, behind nginx
SMTP_PORT=${SMTP_PORT:-2526}          # aiosmtpd
SQL_PORT=${SQL_PORT:-14331}           # the SQL Server stand-in
RUN_DIR=${RUN_DIR:-$ROOT/.run}        # pids, logs, nginx's files
MAIL_DIR=${MAIL_DIR:-$RUN_DIR/mail}   # the Maildir each mail lands in
SQL_LOG="$RUN_DIR/sqlserver.log"      # the SQL Server stand-in's log, with each SMS it would send
SERVICE_URL="http://127.0.0.1:$HTTP_PORT/IGFSSmartService.svc"
