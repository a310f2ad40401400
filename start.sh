#!/bin/sh
# Starts the page on http://127.0.0.1:8080/: MariaDB, the schema, the build, the FastCGI server and nginx.
set -e
cd "$(dirname "$0")"
mkdir -p log
mysqladmin ping >/dev/null 2>&1 || service mariadb start >log/mariadb.log 2>&1
mysql < src/App_Data/schema.sql
dotnet build -v q src
MONO_IOMAP=all fastcgi-mono-server4 /applications=/:"$PWD/src" /socket=tcp:127.0.0.1:9000 >log/fastcgi.log 2>&1 &
echo $! >log/fastcgi.pid
nginx -p "$PWD/" -c nginx.conf
for i in $(seq 60); do
    curl -so /dev/null -f http://127.0.0.1:8080/Inventory/Report/CRReportReceivePurchase.aspx && exit 0
    sleep 2
done
echo "The page did not answer: see log/" >&2
exit 1
