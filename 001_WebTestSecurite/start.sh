#!/bin/bash
# Starts the site on http://127.0.0.1:8080/ (nginx in front of fastcgi-mono-server4) and the SQL Server
# stand-in; "start.sh stop" stops them. Their logs are in run/.
cd "$(dirname "$0")"
mkdir -p run
if [ "$1" = stop ]; then
    for pid in $(cat run/pids); do kill -- -$pid; done
    rm run/pids
    exit
fi
[ -f src/bin/WebTestSecurite.dll ] || dotnet build src/WebTestSecurite.vbproj || exit 1
setsid dotnet run --project ../stubs/SqlServer -- pubs.sql > run/sql.log 2>&1 &
echo $! >> run/pids
setsid fastcgi-mono-server4 /applications=/:"$PWD/src" /socket=tcp:127.0.0.1:9000 > run/fastcgi.log 2>&1 &
echo $! >> run/pids
setsid nginx -p "$PWD/" -c nginx.conf > run/nginx.out 2>&1 &
echo $! >> run/pids
for i in $(seq 120); do
    curl -sf -o /dev/null http://127.0.0.1:8080/login.aspx && (: < /dev/tcp/127.0.0.1/1433) 2> /dev/null && exit 0
    sleep 1
done
echo "the site did not answer" >&2
exit 1
