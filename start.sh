#!/bin/bash
# Starts LorleNo: builds what is stale, then the SMTP stand-in, the SQL Server stand-in, the
# fastcgi server (Mono) and nginx. Stays in the foreground; Ctrl-C stops what it started.
# LORLENO_FRESH=1 empties the data folder first (database, documents, images, mails).
set -e
ROOT=$(cd "$(dirname "$0")" && pwd)
DATA=/var/lib/lorleno
RUN=$ROOT/.run
[ "${LORLENO_FRESH:-0}" = 1 ] && rm -rf "$DATA"
mkdir -p "$DATA"/DocumentiAttivi "$DATA"/ArchivioDocumenti "$DATA"/ImmaginiNews "$DATA"/Maildir/{cur,new,tmp} \
    "$RUN"/{body,fastcgi,proxy,uwsgi,scgi}

dotnet build "$ROOT/src/LorleNo.vbproj" -nologo -v q
[ -f "$ROOT/stubs/SqlServer/SqlServer.vbproj" ] && dotnet build "$ROOT/stubs/SqlServer/SqlServer.vbproj" -nologo -v q -o "$ROOT/stubs/SqlServer/bin"

PIDS=()
stop() { kill "${PIDS[@]}" 2>/dev/null; wait 2>/dev/null; exit 0; }
trap stop INT TERM

/usr/bin/python3 -m aiosmtpd -n -l 127.0.0.1:25 -c aiosmtpd.handlers.Mailbox "$DATA/Maildir" > "$RUN/smtp.log" 2>&1 &
PIDS+=($!)
dotnet "$ROOT/stubs/SqlServer/bin/SqlServer.dll" --port 1433 --db "$DATA/LorleNo.db" --schema "$ROOT/db/LorleNo.sql" \
    > "$RUN/sqlserver.log" 2>&1 &
PIDS+=($!)
PATH="$ROOT/stubs:$PATH" MONO_IOMAP=all fastcgi-mono-server4 /applications=/:"$ROOT/src" /socket=tcp:127.0.0.1:9000 \
    > "$RUN/fastcgi.log" 2>&1 &
PIDS+=($!)
sed -e "s|@ROOT@|$ROOT|g" -e "s|@RUN@|$RUN|g" "$ROOT/host/nginx.conf" > "$RUN/nginx.conf"
nginx -c "$RUN/nginx.conf" -p "$RUN" > "$RUN/nginx.log" 2>&1 &
PIDS+=($!)

echo "LorleNo: http://127.0.0.1:8080/"
wait
