#!/usr/bin/env bash
# Builds src/, stubs/, example/ and tests/, starts the SMTP server on 127.0.0.1:25 and the SQL Server stand-in
# on 127.0.0.1:14330 with the tests' databases, then runs the tests under mono.
set -u
cd "$(dirname "$0")"
dotnet build tests/CommonFiles.Tests.vbproj -nologo -v q -clp:ErrorsOnly || exit 1
dotnet build stubs/SqlServer/SqlServer.vbproj -nologo -v q -clp:ErrorsOnly || exit 1
dotnet build example/Example.vbproj -nologo -v q -clp:ErrorsOnly || exit 1
run=tests/bin/run
rm -rf "$run" && mkdir -p "$run"
/usr/bin/python3 -u -m aiosmtpd -n -l 127.0.0.1:25 > "$run/smtp.log" 2>&1 &
smtp=$!
mono stubs/SqlServer/bin/Debug/net48/SqlServer.exe 14330 Company=src/schema.sql Company=tests/company.sql oacs=src/schema.sql oacs=tests/oacs.sql \
  RMCS=tests/rmcs.sql Empty=src/schema.sql > "$run/sqlserver.log" 2>&1 &
sql=$!
trap 'kill $smtp $sql 2>/dev/null' EXIT
for i in $(seq 100); do grep -q ready "$run/sqlserver.log" && break; sleep 0.2; done
grep -q ready "$run/sqlserver.log" || { cat "$run/sqlserver.log"; exit 1; }
for i in $(seq 50); do (exec 3<>/dev/tcp/127.0.0.1/25) 2>/dev/null && break; sleep 0.2; done
SMTP_LOG="$PWD/$run/smtp.log" mono "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" \
  tests/bin/Debug/net48/CommonFiles.Tests.dll | tee "$run/xunit.log"
status=${PIPESTATUS[0]}
# The runner's summary as the closing line "N passed, N failed".
sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\), Skipped: \([0-9]*\).*/\1 \2 \3 \4/p' "$run/xunit.log" |
  { read total errors failed skipped && echo "$((total - errors - failed - skipped)) passed, $((errors + failed)) failed"; }
exit $status
