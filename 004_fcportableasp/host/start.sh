#!/bin/sh
# Hosts fcportableasp the way Mono serves ASP.NET: fastcgi-mono-server4 runs the web
# application in APPDIR (default ../src, built by `dotnet build BackEnd.sln`) behind nginx on
# 127.0.0.1:PORT.
# Usage: start.sh [PORT [RUNDIR [APPDIR]]]   (defaults 8080 and /tmp/fcportableasp)
# RUNDIR holds nginx's files and the FastCGI socket, and is the host's working folder: with
# MONO_IOMAP=all, LogWriter's C:\FcPortableLog files land in RUNDIR/C:/FcPortableLog.
# INT or TERM stops both servers.
PORT=${1:-8080}
RUN=${2:-/tmp/fcportableasp}
HOST=$(cd "$(dirname "$0")" && pwd)
APP=$(cd "${3:-$HOST/../src}" && pwd) || exit 1
mkdir -p "$RUN/C:/FcPortableLog" || exit 1
sed -e "s|@PORT@|$PORT|g" -e "s|@RUN@|$RUN|g" -e "s|@APP@|$APP|g" "$HOST/nginx.conf" > "$RUN/nginx.conf"
cd "$RUN" || exit 1
rm -f fastcgi.sock
MONO_IOMAP=all fastcgi-mono-server4 /applications=/:"$APP" /socket=unix:"$RUN/fastcgi.sock" &
FCGI=$!
nginx -e "$RUN/error.log" -p "$RUN" -c "$RUN/nginx.conf" &
NGINX=$!
trap 'kill $NGINX $FCGI 2>/dev/null' INT TERM
wait
