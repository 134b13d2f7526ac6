#!/usr/bin/env bash
# Starts the example: builds it, starts the SQL Server stand-in with the schema and the sample data
# (databases Acme and oacs), the SMTP server (it prints what it receives), fastcgi-mono-server4 on
# example/ and nginx on 127.0.0.1:8080. Ctrl-C, or `example/run.sh stop`, stops what it started.
cd "$(dirname "$0")"
if [ "${1:-}" = stop ]; then
    [ -f run/pids ] && kill $(cat run/pids) 2>/dev/null
    exit 0
fi
dotnet build Example.vbproj -nologo -v q -clp:ErrorsOnly || exit 1
dotnet build ../stubs/SqlServer/SqlServer.vbproj -nologo -v q -clp:ErrorsOnly || exit 1
rm -rf run && mkdir -p run
cd ..
mono stubs/SqlServer/bin/Debug/net48/SqlServer.exe 1433 Acme=src/schema.sql Acme=example/sample.sql \
    oacs=src/schema.sql oacs=example/sample.sql &
echo $! >> example/run/pids
/usr/bin/python3 -u -m aiosmtpd -n -l 127.0.0.1:25 &
echo $! >> example/run/pids
cd example
fastcgi-mono-server4 /applications=/:"$PWD" /socket=tcp:127.0.0.1:9000 > run/fastcgi.log 2>&1 &
echo $! >> run/pids
nginx -p "$PWD" -c nginx.conf &
echo $! >> run/pids
trap 'kill $(cat run/pids) 2>/dev/null; exit 0' INT TERM
echo "The example is at http://127.0.0.1:8080/Default.aspx (Ctrl-C stops it)"
wait
