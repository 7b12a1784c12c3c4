#!/usr/bin/env bash
# bash start.sh: serves the site on http://127.0.0.1:8080 until Ctrl-C.
# bash start.sh test: the same set-up with the tests' data, then runs the tests.
# Either way it stops all that it started.
set -eu
cd "$(dirname "$0")"
need=""
for p in mono-devel mono-fastcgi-server4 nginx-light mariadb-server fonts-tlwg-garuda-ttf poppler-utils curl; do
  dpkg -s $p >/dev/null 2>&1 || need="$need $p"
done
if [ -n "$need" ]; then apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $need </dev/null; fi

run=$(mktemp -d)
pids=""
trap 'kill $pids 2>/dev/null || true; wait; rm -rf "$run"' EXIT
trap 'exit 130' INT TERM
export MONO_IOMAP=all MONO_TRACE_LISTENER=Console.Error

mariadb-install-db --no-defaults --datadir="$run/db" --user=root >/dev/null
mariadbd --no-defaults --datadir="$run/db" --user=root --bind-address=127.0.0.1 --port=3306 --socket="$run/db.sock" >"$run/db.log" 2>&1 &
pids="$pids $!"
sql="mariadb --socket=$run/db.sock -uroot"
until $sql -e 'SELECT 1' >/dev/null 2>&1; do sleep 1; done
$sql -e "CREATE DATABASE pos CHARACTER SET utf8mb4;
  CREATE USER pos@'127.0.0.1' IDENTIFIED BY 'pos'; GRANT ALL ON pos.* TO pos@'127.0.0.1';
  CREATE USER pos@localhost IDENTIFIED BY 'pos'; GRANT ALL ON pos.* TO pos@localhost;"
$sql pos < db/schema.sql
if [ "${1:-}" = test ]; then $sql pos < tests/data.sql; fi

dotnet build src/App.vbproj -v q -nologo
fastcgi-mono-server4 /applications=/:"$PWD/src" /socket=tcp:127.0.0.1:9001 >"$run/fastcgi.log" &
pids="$pids $!"
cat > "$run/nginx.conf" <<CONF
daemon off;
pid $run/nginx.pid;
error_log $run/nginx.log;
events {}
http {
  access_log off;
  client_body_temp_path $run/body;
  fastcgi_temp_path $run/fastcgi;
  server {
    listen 127.0.0.1:8080;
    root $PWD/src;
    location / {
      fastcgi_pass 127.0.0.1:9001;
      include /etc/nginx/fastcgi_params;
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
      fastcgi_param PATH_INFO "";
    }
  }
}
CONF
nginx -p "$run" -e "$run/nginx.log" -c "$run/nginx.conf" &
pids="$pids $!"
until curl -s -o /dev/null http://127.0.0.1:8080/; do sleep 1; done

if [ "${1:-}" = test ]; then
  dotnet test tests/Tests.vbproj -nologo
else
  echo "Serving http://127.0.0.1:8080/Inventory/Report/CRReportTransferWithCostDocument.aspx — Ctrl-C stops it."
  wait
fi
