#!/usr/bin/env bash
# Installs what the installer needs, then starts its database (elrovex on 127.0.0.1:5432, with the
# table of src/mst_b_cd.sql) and a virtual display :99. A second run leaves both running as they are.
set -e
cd "$(dirname "$0")"
apt-get update -qq
DEBIAN_FRONTEND=noninteractive apt-get install -y -q mono-runtime mono-devel \
    libmono-system-windows-forms4.0-cil xvfb xdotool postgresql-15 >/dev/null

# The password is the one GetNpgsqlConn in src/alert.vb names.
export PGPASSWORD=YOUR_DB_PASSWORD
bin=/usr/lib/postgresql/15/bin
data=/var/lib/postgresql/elrovex
if [ ! -d $data ]; then
    echo "$PGPASSWORD" > /tmp/elrovex-pw && chown postgres /tmp/elrovex-pw
    su postgres -c "$bin/initdb -D $data -U postgres -E UTF8 --locale=C --auth=scram-sha-256 --pwfile=/tmp/elrovex-pw" >/dev/null
    rm /tmp/elrovex-pw
fi
if ! su postgres -c "$bin/pg_ctl -D $data status" >/dev/null; then
    su postgres -c "$bin/pg_ctl -D $data -l $data/server.log -w start \
        -o '-c listen_addresses=127.0.0.1 -p 5432 -c unix_socket_directories=/tmp'"
fi
if [ -z "$(psql -h 127.0.0.1 -U postgres -tAc "select 1 from pg_database where datname = 'elrovex'")" ]; then
    psql -h 127.0.0.1 -U postgres -qc "create database elrovex"
    psql -h 127.0.0.1 -U postgres -d elrovex -q -f src/mst_b_cd.sql
fi

if ! DISPLAY=:99 xdotool getdisplaygeometry >/dev/null 2>&1; then
    Xvfb :99 -screen 0 1024x768x24 >/dev/null 2>&1 &
    sleep 1
fi
