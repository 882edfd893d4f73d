#!/usr/bin/env bash
# Ends the processes scripts/start.sh started, by the PIDs it recorded.
source "$(dirname "$0")/settings.sh"
[ -f "$RUN_DIR/pids" ] || exit 0
while read -r pid; do
  kill "$pid" 2>/dev/null || true
done < "$RUN_DIR/pids"
rm -f "$RUN_DIR/pids"
