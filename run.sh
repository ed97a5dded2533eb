#!/usr/bin/env bash
# The project's commands (see README.md): test | start | start-pg
set -euo pipefail
cd "$(dirname "$0")"
root=$PWD
out=$root/001_MiroTix/src/bin/Debug
export MONO_IOMAP=all

stop() {
  [ -n "${pgdata:-}" ] && runuser -u postgres -- "$pgbin/pg_ctl" -D "$pgdata" -m fast stop >/dev/null || true
  kill $(jobs -p) 2>/dev/null || true
}
trap stop EXIT

# The current display, or Xvfb when there is none.
display() {
  if [ -z "${DISPLAY:-}" ]; then
    Xvfb :77 -screen 0 1024x768x24 >/dev/null 2>&1 &
    export DISPLAY=:77
    sleep 1
  fi
}

# PostgreSQL on 127.0.0.1:5432 with its cluster in $1 (made when missing); postgres logs in with any password.
postgres() {
  pgbin=$(ls -d /usr/lib/postgresql/*/bin | sort -V | tail -n 1)
  mkdir -p "$1" && chown postgres "$1"
  [ -f "$1/data/PG_VERSION" ] || runuser -u postgres -- "$pgbin/initdb" -A trust -U postgres -D "$1/data" >/dev/null
  pgdata=$1/data
  runuser -u postgres -- "$pgbin/pg_ctl" -D "$pgdata" -l "$1/log" -w start -o "-c listen_addresses=127.0.0.1 -p 5432 -k $1" >/dev/null
}

# The SQL Server stand-in on 127.0.0.1:1433, its databases in $1.
sqlserver() {
  mkdir -p "$1"
  SQLSERVER_DATA=$1 dotnet "$root/stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll" &
  sleep 2
}

# The program as built, laid out in $out/$1; what it changed there (Web.config) stays.
layout() {
  mkdir -p "$out/$1" && cp -ru "$out/net48/." "$out/$1/" && cd "$out/$1"
}

dotnet build All.slnx -nologo -v q
case "${1:-}" in
  test)
    display
    postgres "$(mktemp -d)"
    dotnet test All.slnx --no-build -nologo
    ;;
  start)
    # The program ready to create or upgrade a database on the stand-in (pick 默认实例), with the
    # default data folder (C:\MiroTix\, as Mono names it) and the web app's bin folder beside it,
    # so that Web.config is filled.
    layout app
    mkdir -p 'C:\MiroTix\' bin
    sqlserver "$out/SqlServerData"
    display
    mono MiroTix.exe "${@:2}"
    ;;
  start-pg)
    # The program with PGSql beside it and the web app's config.php stand-in in ..\ThinkPHP.
    layout pg/app
    cp -ru "$root/001_MiroTix/src/PGSql" . && cp -ru "$root/stubs/ThinkPHP" ..
    postgres "$out/pg/server"
    display
    mono MiroTix.exe "${@:2}"
    ;;
  *) echo "usage: $0 test | start | start-pg" >&2; exit 2 ;;
esac
