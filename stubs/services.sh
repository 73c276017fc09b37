#!/usr/bin/env bash
# Starts the services this project's example and tests need, each unless it already runs:
#   redis on 127.0.0.1:5002 (Debian's redis-server, installed when missing, no persistence);
#   the SQL Server stand-in (stubs/SqlServer) on 127.0.0.1:1433, seeded from stubs/SqlServer/seed.
# Usage: stubs/services.sh [--restart]
#   --restart  stop a running stand-in and start it again, so its catalogs are seeded afresh.
# Environment: SQLSTANDIN_PASSWORD, the sa password (default Stand1n-Pass);
#   SQLSTANDIN_PORT, the stand-in's port (default 1433).
# Logs: /tmp/redis-5002.log, /tmp/sqlserver-standin-1433.log (build: /tmp/sqlserver-standin-build.log).
set -euo pipefail

stubs="$(cd "$(dirname "${BASH_SOURCE[0]}")" && pwd)"
project="$stubs/SqlServer"
redis_port=5002
sql_port="${SQLSTANDIN_PORT:-1433}"
password="${SQLSTANDIN_PASSWORD:-Stand1n-Pass}"
redis_log=/tmp/redis-$redis_port.log
sql_log=/tmp/sqlserver-standin-$sql_port.log
sql_pidfile=/tmp/sqlserver-standin-$sql_port.pid

restart=0
for arg in "$@"; do
  case "$arg" in
    --restart) restart=1 ;;
    *) echo "usage: $0 [--restart]" >&2; exit 2 ;;
  esac
done

listening() { (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null; }

as_root() { if [ "$(id -u)" -eq 0 ]; then "$@"; else sudo "$@"; fi; }

# wait_for PORT NAME LOG [PID]: up to 60 s for PORT to accept connections.
wait_for() {
  for _ in $(seq 1 120); do
    listening "$1" && return 0
    if [ -n "${4:-}" ] && ! kill -0 "$4" 2>/dev/null; then break; fi
    sleep 0.5
  done
  echo "services.sh: $2 is not accepting connections on 127.0.0.1:$1; end of $3:" >&2
  tail -n 20 "$3" >&2 || true
  exit 1
}

# Stops the stand-in on our port: the process in the pid file or the one listening, if it is ours.
stop_standin() {
  local pids=""
  [ -f "$sql_pidfile" ] && pids="$(cat "$sql_pidfile")"
  pids="$pids $(ss -Hltnp "sport = :$sql_port" 2>/dev/null | grep -o 'pid=[0-9]*' | cut -d= -f2 || true)"
  for pid in $pids; do
    if tr '\0' ' ' 2>/dev/null <"/proc/$pid/cmdline" | grep -q "SqlServer.dll --port $sql_port "; then kill "$pid"; fi
  done
  for _ in $(seq 1 50); do listening $sql_port || break; sleep 0.2; done
  rm -f "$sql_pidfile"
}

# redis
if ! command -v redis-server >/dev/null; then
  echo "services.sh: installing redis-server"
  as_root apt-get update -qq
  as_root env DEBIAN_FRONTEND=noninteractive apt-get install -y -qq redis-server >/dev/null
fi
if ! listening $redis_port; then
  redis-server --bind 127.0.0.1 --port $redis_port --daemonize yes --save '' --appendonly no \
    --dir /tmp --logfile "$redis_log" --pidfile /tmp/redis-$redis_port.pid
fi

# SQL Server stand-in
if [ $restart -eq 1 ]; then stop_standin; fi
sql_pid=""
if listening $sql_port; then
  if [ $restart -eq 1 ]; then
    echo "services.sh: port $sql_port is held by something other than the stand-in" >&2
    exit 1
  fi
else
  if ! dotnet build "$project/SqlServer.vbproj" -nologo -v q >/tmp/sqlserver-standin-build.log 2>&1; then
    cat /tmp/sqlserver-standin-build.log >&2
    exit 1
  fi
  setsid nohup dotnet "$project/bin/Debug/net10.0/SqlServer.dll" --port $sql_port \
    --password "$password" --seed "$project/seed" >"$sql_log" 2>&1 </dev/null &
  sql_pid=$!
  echo $sql_pid >"$sql_pidfile"
fi

wait_for $redis_port redis "$redis_log"
wait_for $sql_port "the SQL Server stand-in" "$sql_log" "$sql_pid"
echo "services.sh: redis on 127.0.0.1:$redis_port, SQL Server stand-in on 127.0.0.1:$sql_port"
