#!/usr/bin/env bash
# Stops the SQL Server stand-in that start.sh started on the data folder $STANDIN_DATA (default
# /tmp/sqlserverstandin): the stand-in whose process id is in standin.pid, then that folder's PostgreSQL.
set -u
DATA=${STANDIN_DATA:-/tmp/sqlserverstandin}
RUN=()
if [ "$(id -u)" = 0 ]; then RUN=(runuser -u postgres --); fi
if [ -f "$DATA/standin.pid" ]; then
  pid=$(cat "$DATA/standin.pid")
  kill "$pid" 2>/dev/null
  while kill -0 "$pid" 2>/dev/null; do sleep 0.2; done
  rm -f "$DATA/standin.pid"
fi
if [ -f "$DATA/pg/PG_VERSION" ]; then
  "${RUN[@]}" /usr/lib/postgresql/15/bin/pg_ctl -D "$DATA/pg" stop -m fast >/dev/null 2>&1
fi
exit 0
