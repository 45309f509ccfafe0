#!/bin/bash
# Installs what is missing, builds the site, starts PostgreSQL with the schema and the site
# (Mono's FastCGI server behind nginx) on 127.0.0.1, and prints the page's address.
set -e
cd "$(dirname "$0")"
PG=/usr/lib/postgresql/15/bin RUN=/tmp/cssd-run SITE=$PWD/src
if ! which mcs fastcgi-mono-server4 nginx $PG/initdb >/dev/null; then
    apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mono-devel mono-fastcgi-server4 nginx-light postgresql >/dev/null
fi
dotnet build src/App.vbproj -nologo -v q
mkdir -p $RUN && chown postgres $RUN
[ -d $RUN/pg ] || su postgres -c "$PG/initdb -D $RUN/pg -A trust -U postgres" >/dev/null
su postgres -c "$PG/pg_ctl status -D $RUN/pg" >/dev/null || su postgres -c "$PG/pg_ctl start -w -D $RUN/pg -l $RUN/pg.log -o '-p 54329 -k $RUN -c listen_addresses=127.0.0.1'" >/dev/null
if ! psql -h 127.0.0.1 -p 54329 -U postgres -lqt | grep -qw cssd; then
    psql -h 127.0.0.1 -p 54329 -U postgres -qc "CREATE DATABASE cssd"
    psql -h 127.0.0.1 -p 54329 -U postgres -d cssd -qf src/App_Data/Schema.sql
fi
[ -f $RUN/nginx.pid ] && nginx -c $RUN/nginx.conf -s stop 2>/dev/null || true
pkill -f fastcgi-mono-server4 || true
cat > $RUN/nginx.conf <<CONF
daemon on; pid $RUN/nginx.pid; error_log $RUN/nginx.log;
events {}
http {
    access_log off; client_body_temp_path $RUN; fastcgi_temp_path $RUN;
    server {
        listen 127.0.0.1:8095;
        location / {
            root $SITE; fastcgi_pass 127.0.0.1:9095; include /etc/nginx/fastcgi_params;
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name; fastcgi_param PATH_INFO "";
        }
    }
}
CONF
setsid fastcgi-mono-server4 /applications=/:$SITE /socket=tcp:127.0.0.1:9095 >$RUN/fastcgi.log 2>&1 </dev/null &
nginx -c $RUN/nginx.conf
for i in $(seq 60); do curl -sfo /dev/null http://127.0.0.1:8095/SignIn.axd && break; sleep 1; done
echo "The CSSD machine schedule: http://127.0.0.1:8095/CSSDSchedule.aspx"
