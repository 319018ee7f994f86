#!/usr/bin/env bash
# Serves the promotion setup page on http://127.0.0.1:8080/ until stopped:
# MariaDB (its data in .run/, the database loaded anew from db/schema.sql), the Mono FastCGI server and nginx.
# ./run.sh test does the same, runs the tests, stops what it started and exits with their result.
set -e
cd "$(dirname "$0")"
ROOT=$PWD
RUN=$ROOT/.run
missing=""
for p in mono-devel mono-fastcgi-server4 nginx-light mariadb-server; do
    dpkg -s $p >/dev/null 2>&1 || missing="$missing $p"
done
if [ -n "$missing" ]; then
    apt-get update
    DEBIAN_FRONTEND=noninteractive apt-get install -y $missing
fi
dotnet build src/App.vbproj
mkdir -p "$RUN"
trap 'kill $(jobs -p) 2>/dev/null; wait' EXIT

[ -d "$RUN/db" ] || mariadb-install-db --user=root --datadir="$RUN/db" >"$RUN/install-db.log"
mariadbd --user=root --datadir="$RUN/db" --socket="$RUN/mysql.sock" --pid-file="$RUN/mysql.pid" \
    --bind-address=127.0.0.1 --port=3307 >"$RUN/mariadb.log" 2>&1 &
for i in $(seq 60); do mariadb-admin --socket="$RUN/mysql.sock" ping >/dev/null 2>&1 && break; sleep 1; done
mariadb --socket="$RUN/mysql.sock" <<'SQL'
DROP DATABASE IF EXISTS pos;
CREATE DATABASE pos CHARACTER SET utf8mb4;
CREATE USER IF NOT EXISTS 'pos'@'127.0.0.1' IDENTIFIED BY 'pos';
GRANT ALL ON pos.* TO 'pos'@'127.0.0.1';
SQL
mariadb --socket="$RUN/mysql.sock" pos <db/schema.sql

fastcgi-mono-server4 /applications=/:"$ROOT/src" /socket=tcp:127.0.0.1:9000 >"$RUN/fastcgi.log" 2>&1 &
cat >"$RUN/nginx.conf" <<CONF
daemon off;
pid $RUN/nginx.pid;
error_log $RUN/nginx.log;
events {}
http {
    access_log off;
    server {
        listen 127.0.0.1:8080;
        root $ROOT/src;
        location / {
            include /etc/nginx/fastcgi_params;
            fastcgi_index promotion_setup.aspx;
            fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
            fastcgi_param PATH_INFO "";
            fastcgi_pass 127.0.0.1:9000;
        }
    }
}
CONF
nginx -c "$RUN/nginx.conf" &
for port in 9000 8080; do
    for i in $(seq 60); do (exec 3<>/dev/tcp/127.0.0.1/$port) 2>/dev/null && break; sleep 1; done
done
echo "Serving on http://127.0.0.1:8080/ (sign in at http://127.0.0.1:8080/login.aspx)"

if [ "$1" = test ]; then
    dotnet test tests
else
    wait
fi
