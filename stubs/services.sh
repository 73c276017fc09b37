#!/usr/bin/env bash
# Starts the services this project's example and tests need, each unless it already runs:
#   redis on 127.0.0.1:5002 (Debian's redis-server, installed when missing, no persistence);
#   a Kerberos realm EXAMPLE (krb5-kdc on 127.0.0.1:88) and a ticket, and dbserver.example in /etc/hosts;
#   the SQL Server stand-in (stubs/SqlServer) on 127.0.0.1:1433, seeded from stubs/SqlServer/seed,
#   with the SQL Server Browser for instance PAYROLL on UDP 1434 when that port is free.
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

# Integrated security for the bitmap job (server dbserver.example\PAYROLL): a hosts entry for
# dbserver.example, a local Kerberos realm on Debian's krb5-kdc (127.0.0.1:88) with the instance's
# service principal in /etc/krb5.keytab (where the stand-in's GSSAPI finds it; MIT lowercases the
# host part, instance included), and a client ticket for this user from kinit.
realm=EXAMPLE
spn=MSSQLSvc/dbserver.example:payroll
client="$(id -un)"
grep -q '[[:space:]]dbserver\.example$' /etc/hosts || echo '127.0.0.1 dbserver.example' | as_root tee -a /etc/hosts >/dev/null
if ! command -v krb5kdc >/dev/null || ! command -v kadmin.local >/dev/null || ! command -v kinit >/dev/null; then
  echo "services.sh: installing krb5-kdc, krb5-admin-server, krb5-user"
  as_root apt-get update -qq
  as_root env DEBIAN_FRONTEND=noninteractive apt-get install -y -qq krb5-kdc krb5-admin-server krb5-user >/dev/null
fi
if ! grep -q "default_realm = $realm\$" /etc/krb5.conf 2>/dev/null; then
  printf '[libdefaults]\n\tdefault_realm = %s\n\tdns_lookup_kdc = false\n\tdns_canonicalize_hostname = false\n\trdns = false\n[realms]\n\t%s = {\n\t\tkdc = 127.0.0.1:88\n\t}\n[domain_realm]\n\tdbserver.example = %s\n' \
    "$realm" "$realm" "$realm" | as_root tee /etc/krb5.conf >/dev/null
fi
if ! grep -q "^\s*$realm = {" /etc/krb5kdc/kdc.conf 2>/dev/null; then
  printf '[kdcdefaults]\n\tkdc_ports = 88\n\tkdc_tcp_ports = 88\n[realms]\n\t%s = {\n\t\tdatabase_name = /var/lib/krb5kdc/principal\n\t\tkey_stash_file = /etc/krb5kdc/stash\n\t}\n' \
    "$realm" | as_root tee /etc/krb5kdc/kdc.conf >/dev/null
fi
if [ ! -f /var/lib/krb5kdc/principal ]; then
  as_root kdb5_util -r $realm create -s -P "$(head -c 24 /dev/urandom | base64)" >/dev/null
fi
listening 88 || as_root krb5kdc -P /tmp/krb5kdc.pid
for principal in "$spn" "$client"; do
  if ! as_root kadmin.local -q "getprinc $principal" 2>/dev/null | grep -q '^Principal:'; then
    as_root kadmin.local -q "addprinc -randkey -clearpolicy $principal" >/dev/null
    keytab=/etc/krb5.keytab; [ "$principal" = "$client" ] && keytab=/etc/krb5kdc/client.keytab
    as_root kadmin.local -q "ktadd -k $keytab $principal" >/dev/null
  fi
done
wait_for 88 "the Kerberos KDC" /var/log/syslog
klist -s || kinit -k -t /etc/krb5kdc/client.keytab "$client"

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
