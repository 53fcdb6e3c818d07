#!/usr/bin/env bash
# Builds and starts the site on 127.0.0.1: MariaDB with a fresh database (schema and the sample data of stubs/),
# Mono's FastCGI host serving src/, and nginx in front. "bash start.sh stop" stops them.
# Ports: WEB_PORT (8080) and FCGI_PORT (9000) from the environment, the database's DBPort from src/Web.config.
set -e
root=$(cd "$(dirname "$0")" && pwd); run=$root/run
WEB_PORT=${WEB_PORT:-8080}; FCGI_PORT=${FCGI_PORT:-9000}
cfg() { sed -n "s/.*key=\"$1\" value=\"\([^\"]*\)\".*/\1/p" "$root/src/Web.config"; }
for f in web fcgi db; do
  pid=$(cat "$run/$f.pid" 2>/dev/null) || continue
  kill "$pid" 2>/dev/null && while kill -0 "$pid" 2>/dev/null; do sleep 0.2; done
  rm -f "$run/$f.pid"
done
[ "$1" = stop ] && exit 0

mkdir -p "$run"
dotnet build "$root/src" -nologo -v q -clp:ErrorsOnly
[ -d "$run/db/mysql" ] || mariadb-install-db --datadir="$run/db" --auth-root-authentication-method=normal > "$run/db-install.log" 2>&1
mariadbd --no-defaults --user=root --datadir="$run/db" --socket="$run/db.sock" --bind-address=127.0.0.1 \
  --port="$(cfg DBPort)" --skip-name-resolve > "$run/db.log" 2>&1 & echo $! > "$run/db.pid"
for i in $(seq 60); do mariadb-admin --socket="$run/db.sock" ping > /dev/null 2>&1 && break; sleep 0.5; done
db=$(cfg DBName); user="'$(cfg DBUser)'@'127.0.0.1'"
{ echo "DROP DATABASE IF EXISTS $db; CREATE DATABASE $db; USE $db;"
  cat "$root/src/App_Data/schema.sql" "$root/stubs/sampledata.sql"
  echo "CREATE OR REPLACE USER $user IDENTIFIED BY '$(cfg DBPassword)'; GRANT ALL ON $db.* TO $user;"
} | mariadb --socket="$run/db.sock" -u root

fastcgi-mono-server4 /applications=/:"$root/src" /socket=tcp:127.0.0.1:$FCGI_PORT > "$run/fcgi.log" 2>&1 & echo $! > "$run/fcgi.pid"
sed "s#RUN#$run#g; s#SRC#$root/src#; s#WEB_PORT#$WEB_PORT#; s#FCGI_PORT#$FCGI_PORT#" "$root/nginx.conf" > "$run/nginx.conf"
nginx -e stderr -p "$run" -c "$run/nginx.conf" > "$run/web.log" 2>&1 & echo $! > "$run/web.pid"
url=http://127.0.0.1:$WEB_PORT/settingKDSSaleModeProperty.aspx
for i in $(seq 120); do curl -sf -o /dev/null "$url" && echo "Started: $url" && exit 0; sleep 1; done
echo "The site did not answer; see $run/*.log" >&2; exit 1
