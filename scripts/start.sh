#!/bin/bash
# Installs, builds and starts the purchase-request web app:
# MariaDB, fastcgi-mono-server4 on 127.0.0.1:9001 and nginx on http://127.0.0.1:8080/.
# RESET=1 recreates both databases from db/schema.sql.
set -e
ROOT="$(cd "$(dirname "$0")/.." && pwd)"
WEB="$ROOT/src"
RUN=/tmp/posinventory
mkdir -p "$RUN"

# 1. Packages
PKGS="mono-complete mono-fastcgi-server4 nginx-light mariadb-server curl"
MISSING=""
for p in $PKGS; do
  dpkg -s "$p" >/dev/null 2>&1 || MISSING="$MISSING $p"
done
if [ -n "$MISSING" ]; then
  apt-get update
  DEBIAN_FRONTEND=noninteractive apt-get install -y $MISSING
fi

# 2. Build (src/bin/App.dll, with MySql.Data.dll beside it)
dotnet build "$WEB/App.vbproj" -nologo -v q -p:CopyLocalLockFileAssemblies=true
test -f "$WEB/bin/App.dll" && test -f "$WEB/bin/MySql.Data.dll"

# 3. Database
if ! mysqladmin ping >/dev/null 2>&1; then
  service mariadb start >/dev/null 2>&1 || (nohup mysqld_safe >"$RUN/mysqld.log" 2>&1 &)
  for i in $(seq 60); do mysqladmin ping >/dev/null 2>&1 && break; sleep 1; done
  mysqladmin ping >/dev/null
fi
for host in 127.0.0.1 localhost; do
  mysql -uroot -e "CREATE USER IF NOT EXISTS 'posuser'@'$host' IDENTIFIED BY 'pospass';
    GRANT ALL ON posinventory.* TO 'posuser'@'$host'; GRANT ALL ON posinventoryhq.* TO 'posuser'@'$host';"
done
for db in posinventory posinventoryhq; do
  if [ "$RESET" = "1" ] || [ -z "$(mysql -uroot -N -e "SHOW DATABASES LIKE '$db'")" ]; then
    mysql -uroot -e "DROP DATABASE IF EXISTS $db; CREATE DATABASE $db CHARACTER SET utf8mb4;"
    mysql -uroot "$db" <"$ROOT/db/schema.sql"
  fi
done

# 4. Mono FastCGI server (restart the one this script started before)
if [ -f "$RUN/fastcgi.pid" ] && grep -qs fastcgi-mono "/proc/$(cat "$RUN/fastcgi.pid")/cmdline"; then
  kill "$(cat "$RUN/fastcgi.pid")"
  for i in $(seq 20); do kill -0 "$(cat "$RUN/fastcgi.pid")" 2>/dev/null || break; sleep 0.5; done
fi
MONO_IOMAP=all nohup fastcgi-mono-server4 /applications=/:"$WEB"/ /socket=tcp:127.0.0.1:9001 \
  >/tmp/posinventory-fastcgi.log 2>&1 &
echo $! >"$RUN/fastcgi.pid"

# 5. nginx with a config of its own
cat >"$RUN/nginx.conf" <<EOF
pid $RUN/nginx.pid;
error_log /tmp/posinventory-nginx.log;
events {}
http {
  include /etc/nginx/mime.types;
  access_log off;
  server {
    listen 127.0.0.1:8080;
    root $WEB;
    location / {
      fastcgi_pass 127.0.0.1:9001;
      include /etc/nginx/fastcgi_params;
      fastcgi_param PATH_INFO "";
      fastcgi_param SCRIPT_FILENAME \$document_root\$fastcgi_script_name;
    }
  }
}
EOF
if [ -f "$RUN/nginx.pid" ] && grep -qs nginx "/proc/$(cat "$RUN/nginx.pid")/cmdline"; then
  nginx -e /tmp/posinventory-nginx.log -c "$RUN/nginx.conf" -s reload
else
  nginx -e /tmp/posinventory-nginx.log -c "$RUN/nginx.conf"
fi

# 6. Wait for the sign-in page (the first request compiles; Mono answers errors with 200 too)
URL=http://127.0.0.1:8080/logout.aspx
for i in $(seq 90); do
  curl -s "$URL" | grep -q txtStaffCode && break
  sleep 1
done
curl -s "$URL" | grep -q txtStaffCode || { echo "no sign-in page at $URL (see /tmp/posinventory-fastcgi.log)"; exit 1; }
echo "Running: $URL"
echo "Sign-ins: manager/manager1 (approves and cancels), buyer/buyer1, clerk/clerk1"
