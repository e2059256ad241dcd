#!/usr/bin/env bash
# Installs what is missing (Debian), starts the services on 127.0.0.1 (MariaDB with the schema,
# FTP, SMTP, the stand-in servers of stubs/, Xvfb), builds the program and runs the tests.
#   bash test.sh              all of it
#   bash test.sh --services   only install and start the services
set -euo pipefail
cd "$(dirname "$0")"
ROOT=$(pwd)
RUN=/tmp/pntools
export MONO_IOMAP=all DOTNET_CLI_TELEMETRY_OPTOUT=1 DOTNET_NOLOGO=1

need=()
for p in mono-complete libgdiplus xvfb xauth mariadb-server python3-pyftpdlib python3-aiosmtpd gcc; do
  dpkg -s "$p" >/dev/null 2>&1 || need+=("$p")
done
if [ ${#need[@]} -gt 0 ]; then
  apt-get update -q
  DEBIAN_FRONTEND=noninteractive apt-get install -y -q "${need[@]}"
fi
mkdir -p "$RUN"/ftp "$RUN"/mail "$RUN"/transfer "$RUN"/log

port_open() { (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null; }
wait_port() { for _ in $(seq 1 60); do port_open "$1" && return 0; sleep 0.5; done; echo "port $1 did not open" >&2; return 1; }
# start NAME PORT COMMAND...: (re)starts a service in the background, its pid in $RUN/NAME.pid
start() {
  local name=$1 port=$2; shift 2
  [ -f "$RUN/$name.pid" ] && kill "$(cat "$RUN/$name.pid")" 2>/dev/null && sleep 0.5 || true
  nohup "$@" >"$RUN/log/$name.log" 2>&1 &
  echo $! >"$RUN/$name.pid"
  [ "$port" = - ] || wait_port "$port"
}

# MariaDB with the schema and the user of hw2000.ini
if ! mysqladmin -uroot ping >/dev/null 2>&1; then
  service mariadb start >/dev/null 2>&1 || service mysql start >/dev/null 2>&1 || {
    mkdir -p /run/mysqld && chown mysql:mysql /run/mysqld
    nohup mysqld_safe --bind-address=127.0.0.1 >"$RUN/log/mysqld.log" 2>&1 &
  }
  for _ in $(seq 1 60); do mysqladmin -uroot ping >/dev/null 2>&1 && break; sleep 0.5; done
fi
mysql -uroot < 002_PNTools/src/schema.sql
mysql -uroot -e "CREATE USER IF NOT EXISTS 'pntools'@'127.0.0.1' IDENTIFIED BY 'pntest';
  CREATE USER IF NOT EXISTS 'pntools'@'localhost' IDENTIFIED BY 'pntest';
  GRANT ALL ON *.* TO 'pntools'@'127.0.0.1'; GRANT ALL ON *.* TO 'pntools'@'localhost';"

# FTP and SMTP (Debian's python3, not another python3 on PATH)
start ftp 2121 /usr/bin/python3 -m pyftpdlib -i 127.0.0.1 -p 2121 -u ftpuser -P ftppass -d "$RUN/ftp" -w
# aiosmtpd's command line can't check a login: this launcher takes AUTH without TLS for mailuser/mailpass only
mkdir -p "$RUN"/mail/cur "$RUN"/mail/new "$RUN"/mail/tmp
start smtp 2525 /usr/bin/python3 -c 'import sys, time
from aiosmtpd.controller import Controller
from aiosmtpd.handlers import Mailbox
from aiosmtpd.smtp import AuthResult
ok = lambda server, session, envelope, mechanism, data: AuthResult(success=(data.login, data.password) == (b"mailuser", b"mailpass"), handled=False)
Controller(Mailbox(sys.argv[1]), hostname="127.0.0.1", port=2525, authenticator=ok, auth_required=True, auth_require_tls=False).start()
while True: time.sleep(3600)' "$RUN/mail"

# Stand-in servers (stubs/StubServers)
dotnet build stubs/StubServers/StubServers.vbproj -nologo -v q -o "$RUN/stubservers"
start omd 8091 mono "$RUN/stubservers/StubServers.exe" omd 8091 "$ROOT/stubs/StubServers/omd-data"
start transfer 8092 mono "$RUN/stubservers/StubServers.exe" transfer 8092 "$RUN/transfer" pnuser pnpass

# A display for the window: Xvfb takes a free number and writes it to $RUN/display once it is ready
rm -f "$RUN/display"
start xvfb - Xvfb -displayfd 3 -screen 0 1024x768x24 -nolisten tcp 3>"$RUN/display"
for _ in $(seq 1 60); do [ -s "$RUN/display" ] && break; sleep 0.5; done
[ -s "$RUN/display" ] || { cat "$RUN/log/xvfb.log" >&2; exit 1; }
export DISPLAY=":$(tr -d '[:space:]' <"$RUN/display")"
echo "DISPLAY=$DISPLAY"

[ "${1:-}" = --services ] && exit 0

dotnet build 002_PNTools/src/PNTools.vbproj -nologo -v q
set +e
timeout 1500 dotnet test tests/PNTools.Tests.vbproj -nologo --logger "console;verbosity=normal" 2>&1 | tee "$RUN/log/test.log"
rc=${PIPESTATUS[0]}
set -e
# The plain closing line: N passed, N failed
passed=$(sed -n 's/^ *Passed: *\([0-9]*\)$/\1/p' "$RUN/log/test.log" | tail -n 1)
failed=$(sed -n 's/^ *Failed: *\([0-9]*\)$/\1/p' "$RUN/log/test.log" | tail -n 1)
echo "${passed:-0} passed, ${failed:-0} failed"
exit "$rc"
