#!/usr/bin/env bash
# Starts MariaDB with the CAMS database loaded afresh from db/*.sql, then builds and starts the
# SQL Server stand-in (stubs/SqlServer) in the background and waits until its port answers.
set -euo pipefail
export LC_ALL=C

ROOT="$(cd "$(dirname "${BASH_SOURCE[0]}")/.." && pwd)"
STANDIN="$ROOT/stubs/SqlServer"
OUT="$STANDIN/bin/running"
PIDFILE="$OUT/standin.pid"
PORT="$(sed -n 's/.*key="Port" value="\([0-9]*\)".*/\1/p' "$STANDIN/App.config")"

fail() { echo "start.sh: $*" >&2; exit 1; }

if [ ! -x /usr/sbin/mariadbd ]; then
  export DEBIAN_FRONTEND=noninteractive
  apt-get update
  apt-get install -y mariadb-server
fi

if ! mariadb-admin ping --silent >/dev/null 2>&1; then
  service mariadb start || {
    mkdir -p /run/mysqld && chown mysql:mysql /run/mysqld
    nohup /usr/sbin/mariadbd --user=mysql </dev/null >/dev/null 2>&1 &
  }
  for _ in $(seq 60); do mariadb-admin ping --silent >/dev/null 2>&1 && break; sleep 1; done
  mariadb-admin ping --silent >/dev/null 2>&1 || fail "MariaDB did not start"
fi

mariadb <<'SQL'
DROP DATABASE IF EXISTS CAMS;
CREATE DATABASE CAMS CHARACTER SET utf8mb4 COLLATE utf8mb4_general_ci;
DROP USER IF EXISTS 'cams'@'localhost', 'cams'@'127.0.0.1';
CREATE USER 'cams'@'localhost' IDENTIFIED BY 'cams';
CREATE USER 'cams'@'127.0.0.1' IDENTIFIED BY 'cams';
GRANT ALL PRIVILEGES ON CAMS.* TO 'cams'@'localhost', 'cams'@'127.0.0.1';
SQL
for sqlfile in "$ROOT"/db/*.sql; do
  [ -e "$sqlfile" ] || continue
  echo "loading db/$(basename "$sqlfile")"
  mariadb --default-character-set=utf8mb4 CAMS <"$sqlfile" || fail "loading $sqlfile failed"
done

if [ -f "$PIDFILE" ]; then
  OLDPID="$(cat "$PIDFILE")"
  if kill -0 "$OLDPID" 2>/dev/null && grep -q SqlServerStandIn "/proc/$OLDPID/cmdline"; then
    kill "$OLDPID"
    for _ in $(seq 20); do kill -0 "$OLDPID" 2>/dev/null || break; sleep 0.5; done
  fi
  rm -f "$PIDFILE"
fi

dotnet build "$STANDIN/SqlServerStandIn.vbproj" -nologo -v q -o "$OUT" || fail "building the stand-in failed"
nohup dotnet "$OUT/SqlServerStandIn.dll" </dev/null >"$OUT/standin.log" 2>&1 &
echo $! >"$PIDFILE"

for _ in $(seq 60); do
  kill -0 "$(cat "$PIDFILE")" 2>/dev/null || fail "the stand-in stopped; see $OUT/standin.log"
  if (exec 3<>"/dev/tcp/127.0.0.1/$PORT") 2>/dev/null; then
    echo "SQL Server stand-in listening on 127.0.0.1,$PORT (log: $OUT/standin.log)"
    exit 0
  fi
  sleep 1
done
fail "the stand-in did not answer on port $PORT within 60 s; see $OUT/standin.log"
