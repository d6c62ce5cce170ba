#!/usr/bin/env bash
# Starts the site: installs what is missing, starts MariaDB with the database and user that web/web.config
# names, builds App.dll into web/bin and serves web/ at http://127.0.0.1:8080/ (nginx in front of Mono's
# FastCGI server), in the background. Running it again restarts the site. stop.sh stops it.
set -eo pipefail
cd "$(dirname "$0")"
root=$(pwd)
run=/tmp/backend-site
mkdir -p "$run"

missing=""
for p in curl mono-devel mono-fastcgi-server4 nginx-light mariadb-server odbc-mariadb unixodbc; do
  dpkg-query -W -f='${Status}' "$p" 2>/dev/null | grep -q 'install ok installed' || missing="$missing $p"
done
if [ -n "$missing" ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $missing >/dev/null
fi

# MariaDB, and the database and user named by the dbstring in web.config.
if ! mysqladmin ping >/dev/null 2>&1; then
  service mariadb start </dev/null >>"$run/mariadb.log" 2>&1
  touch "$run/mariadb.started"
fi
dbstring=$(sed -n 's/.*key="dbstring" value="\([^"]*\)".*/\1/p' web/web.config)
part() { tr ';' '\n' <<<"$dbstring" | sed -n "s/^$1=//p"; }
db=$(part Database); user=$(part User); pass=$(part Password)
mysql -e "CREATE DATABASE IF NOT EXISTS \`$db\`;
  CREATE USER IF NOT EXISTS '$user'@'localhost' IDENTIFIED BY '$pass';
  CREATE USER IF NOT EXISTS '$user'@'127.0.0.1' IDENTIFIED BY '$pass';
  GRANT ALL ON \`$db\`.* TO '$user'@'localhost';
  GRANT ALL ON \`$db\`.* TO '$user'@'127.0.0.1';"

# App.dll into the web root's bin.
dotnet build src/App.vbproj -nologo -v q
mkdir -p web/bin
cp src/bin/Debug/net48/App.dll src/bin/Debug/net48/App.pdb web/bin/

# The host: restart what an earlier start left running, then nginx and the FastCGI server.
bash stop.sh --site
ln -sfn "$root/web" "$run/web"
MONO_ENV_OPTIONS=--debug setsid fastcgi-mono-server4 /applications=/:"$root/web" /socket=tcp:127.0.0.1:9000 \
  </dev/null >>"$run/fastcgi.log" 2>&1 &
echo $! >"$run/fastcgi.pid"
nginx -p "$run/" -c "$root/host/nginx.conf" </dev/null >>"$run/nginx.log" 2>&1
# The first request compiles the page; wait until the FastCGI server answers through nginx.
for i in $(seq 90); do
  code=$(curl -s -o /dev/null -w '%{http_code}' http://127.0.0.1:8080/shop/default.aspx || true)
  case "$code" in 000|502|503|504) sleep 1 ;; *) break ;; esac
done
echo "site: http://127.0.0.1:8080/shop/ and http://127.0.0.1:8080/PDadmin/"
