#!/usr/bin/env bash
# Builds every part and runs every test. Starts, and ends afterwards, the services the tests use:
# MariaDB (SQL Server's stand-in) with the Movies fixture, an SMTP server on localhost:25, and the
# example application with the tests' own pages at /tests/.
set -euo pipefail
cd "$(dirname "$0")"
source ./start.sh
need_packages mono-complete mono-fastcgi-server4 nginx-light libgdiplus mariadb-server python3-aiosmtpd
dotnet build -nologo -v q Backend.slnx >/dev/null
run=$(mktemp -d)
trap 'kill $(jobs -p) 2>/dev/null; wait; rm -rf "$run"' EXIT

mariadb-install-db --no-defaults --user=root --datadir="$run/db" >/dev/null
mariadbd --no-defaults --user=root --datadir="$run/db" --socket="$run/db.sock" --pid-file="$run/db.pid" \
  --bind-address=127.0.0.1 --port=3306 >"$run/db.log" 2>&1 &
wait_for_port 3306
mariadb --socket="$run/db.sock" -uroot < FrameworkTests/src/Movies.sql

# Mono sends an HTML body as one line, so the server takes lines longer than RFC 5321's limit.
mkdir -p "$run/mail/tmp" "$run/mail/new" "$run/mail/cur"
/usr/bin/python3 -c 'import aiosmtpd.smtp, aiosmtpd.main; aiosmtpd.smtp.SMTP.line_length_limit = 1 << 20; aiosmtpd.main.main()' \
  -n -l 127.0.0.1:25 -c aiosmtpd.handlers.Mailbox "$run/mail" &
wait_for_port 25
export SMTP_MAILDIR=$run/mail

APPS="/tests/:$PWD/WebControlsTest/tests" bash start.sh &
wait_for_port "$PORT"
export WEBCONTROLS_URL=http://127.0.0.1:$PORT/

nunit=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')nunit.consolerunner/3.16.3/tools/nunit3-console.exe
status=0
mono "$nunit" --noresult FrameworkTests/src/bin/Debug/FrameworkTests.dll \
  FrameworkBusiness/tests/bin/Debug/FrameworkBusiness.Tests.dll WebControlsTest/tests/bin/WebControlsTest.Tests.dll \
  | tee "$run/nunit.log" || status=$?
sed -n 's/^ *Test Count: [0-9]*, Passed: \([0-9]*\), Failed: \([0-9]*\),.*/\1 passed, \2 failed/p' "$run/nunit.log"
exit $status
