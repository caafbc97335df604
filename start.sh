#!/usr/bin/env bash
# Installs what is missing, builds, starts MariaDB, the stand-ins and the site (nginx on 127.0.0.1:8080 in
# front of mono-fastcgi-server4 on 127.0.0.1:9000), and serves until Ctrl-C.
# test.sh sources this file for its functions.
set -euo pipefail
ROOT=$(cd "$(dirname "${BASH_SOURCE[0]}")" && pwd)
RUN=$ROOT/.run
SITE=$ROOT/eScriptRun/src
PIDS=()

install_missing() {
  local need=()
  command -v mono >/dev/null || need+=(mono-complete)
  command -v fastcgi-mono-server4 >/dev/null || need+=(mono-fastcgi-server4)
  command -v nginx >/dev/null || need+=(nginx-light)
  command -v mysqld >/dev/null || need+=(mariadb-server)
  /usr/bin/python3 -c 'import aiosmtpd' 2>/dev/null || need+=(python3-aiosmtpd)
  if [ ${#need[@]} -gt 0 ]; then
    apt-get update -qq
    DEBIAN_FRONTEND=noninteractive apt-get install -y -qq "${need[@]}" >/dev/null
  fi
}

build() {
  dotnet build "$ROOT/Backend.sln" -nologo -v q
}

wait_port() { # port, name
  for _ in $(seq 1 60); do
    (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null && return 0
    sleep 1
  done
  echo "$2 did not start on port $1" >&2; return 1
}

start_services() {
  mkdir -p "$RUN" /run/mysqld
  chown mysql:mysql /run/mysqld
  mysqld --user=mysql --bind-address=127.0.0.1 --port=3306 >"$RUN/mysqld.log" 2>&1 &
  PIDS+=($!)
  wait_port 3306 MariaDB
  mysql -uroot <"$ROOT/eScriptRun/database.sql"

  if [ -f "$ROOT/stubs/HttpStandIns/bin/HttpStandIns.exe" ]; then
    mono "$ROOT/stubs/HttpStandIns/bin/HttpStandIns.exe" "$ROOT/stubs/HttpStandIns/data.json" >"$RUN/standins.log" 2>&1 &
    PIDS+=($!)
    wait_port 9100 "HTTP stand-ins"
  fi

  mkdir -p "$RUN/maildir/tmp" "$RUN/maildir/new" "$RUN/maildir/cur"
  /usr/bin/python3 -m aiosmtpd -n -l 127.0.0.1:2525 -c aiosmtpd.handlers.Mailbox "$RUN/maildir" >"$RUN/smtp.log" 2>&1 &
  PIDS+=($!)
  wait_port 2525 SMTP

  (cd "$RUN" && exec fastcgi-mono-server4 "/applications=/:$SITE" /socket=tcp:127.0.0.1:9000 >"$RUN/fastcgi.log" 2>&1) &
  PIDS+=($!)
  sed -e "s|@RUN@|$RUN|g" -e "s|@SITE@|$SITE|g" "$ROOT/eScriptRun/nginx.conf" >"$RUN/nginx.conf"
  nginx -c "$RUN/nginx.conf" -g 'daemon off;' &
  PIDS+=($!)
  wait_port 9000 mono-fastcgi-server4
  wait_port 8080 nginx
}

stop_services() {
  for pid in "${PIDS[@]}"; do
    pkill -TERM -P "$pid" 2>/dev/null || true
    kill -TERM "$pid" 2>/dev/null || true
  done
  wait 2>/dev/null || true
}

if [ "${BASH_SOURCE[0]}" = "$0" ]; then
  install_missing
  build
  trap stop_services EXIT
  start_services
  echo "Serving http://127.0.0.1:8080/setup.asmx and http://127.0.0.1:8080/data_access.asmx - Ctrl-C stops."
  wait
fi
