#!/usr/bin/env bash
# Starts the SQL Server stand-in: a private PostgreSQL 15 on 127.0.0.1:54330 (data in $STANDIN_DATA,
# run as the postgres user when started by root), then the stand-in itself on 127.0.0.1:14330.
# Starts neither that answers on its port already. Its log is $STANDIN_DATA/standin.log, its process id in
# standin.pid; stop.sh stops both.
set -eu
cd "$(dirname "$0")"
DATA=${STANDIN_DATA:-/tmp/sqlserverstandin}
PGBIN=/usr/lib/postgresql/15/bin
RUN=()
if [ "$(id -u)" = 0 ]; then RUN=(runuser -u postgres --); fi
mkdir -p "$DATA"
[ "$(id -u)" = 0 ] && chown postgres "$DATA"
if ! (exec 3<>/dev/tcp/127.0.0.1/54330) 2>/dev/null; then
  if [ ! -f "$DATA/pg/PG_VERSION" ]; then
    "${RUN[@]}" "$PGBIN/initdb" -D "$DATA/pg" -U postgres --auth=trust -E UTF8 --locale=C.UTF-8 >"$DATA/initdb.log"
  fi
  "${RUN[@]}" "$PGBIN/pg_ctl" -D "$DATA/pg" -l "$DATA/pg.log" -w \
    -o "-h 127.0.0.1 -p 54330 -k $DATA" start >/dev/null
fi
if (exec 3<>/dev/tcp/127.0.0.1/14330) 2>/dev/null; then exit 0; fi
dotnet build SqlServerStandIn.vbproj -nologo -v q -clp:ErrorsOnly >/dev/null
setsid nohup mono bin/Debug/SqlServerStandIn.exe >"$DATA/standin.log" 2>&1 < /dev/null &
echo $! >"$DATA/standin.pid"
for _ in $(seq 1 100); do
  if (exec 3<>/dev/tcp/127.0.0.1/14330) 2>/dev/null; then exit 0; fi
  sleep 0.2
done
echo "SQL Server stand-in did not start; see $DATA/standin.log" >&2
exit 1
