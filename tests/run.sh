#!/usr/bin/env bash
# The test command: builds both parts and the SQL Server stand-in, starts the stand-in and an SMTP
# server (aiosmtpd, into a maildir) on 127.0.0.1, runs the tests of both parts under Mono, stops
# what it started and exits with the tests' status.
set -u
cd "$(dirname "$0")/.."
export STANDIN_PORT=${STANDIN_PORT:-14330}
work=$(mktemp -d)
export MAILDIR=$work/mail TMPDIR=$work
dotnet build stubs/SqlServerStandIn --nologo -v q || exit 1
dotnet stubs/SqlServerStandIn/bin/Debug/net10.0/SqlServerStandIn.dll "$STANDIN_PORT" \
  001_ClassHasForum/sql/HasForum.sql 002_ClassBelveTec/sql/BelveTec.sql > "$work/standin.log" 2>&1 &
standin=$!
/usr/bin/python3 -m aiosmtpd -n -l 127.0.0.1:25 -c aiosmtpd.handlers.Mailbox "$MAILDIR" > "$work/smtp.log" 2>&1 &
smtp=$!
trap 'kill $standin $smtp 2>/dev/null; rm -rf "$work"' EXIT
for _ in $(seq 100); do
  grep -q listening "$work/standin.log" && [ -d "$MAILDIR/new" ] && break
  sleep 0.2
done
status=0
for project in tests/HasForum.Tests tests/BelveTec.Tests; do
  dotnet test "$project" --nologo 2>&1 | grep -v 'warning BC' | tee -a "$work/test.log"
  [ "${PIPESTATUS[0]}" -eq 0 ] || status=1
done
passed=$(grep -oE 'Passed: +[0-9]+' "$work/test.log" | awk '{ n += $2 } END { print n + 0 }')
failed=$(grep -oE 'Failed: +[0-9]+' "$work/test.log" | awk '{ n += $2 } END { print n + 0 }')
echo "$passed passed, $failed failed"
[ "$passed" -gt 0 ] || status=1
exit $status
