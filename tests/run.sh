#!/bin/bash
# Builds the program, the stand-ins and the tests, starts the stand-ins on a fresh database and
# runs every test (the weekday ones again under faketime on a Monday and a Tuesday).
set -e -o pipefail
cd "$(dirname "$0")/.."
dotnet build stubs/AlneTorStubs.vbproj -v q -nologo
dotnet build tests/AlneTor.Tests.vbproj -v q -nologo
work=$(mktemp -d)
export ALNETOR_MAIL_DIR="$work/mail"
bash stubs/setup-cert.sh "$work/cert"
mono stubs/bin/Debug/net48/AlneTorStubs.exe "$work/test.sqlite" src/Schema.sql "$ALNETOR_MAIL_DIR" "$work/cert/smtp.pfx" > "$work/stubs.log" 2>&1 &
stubs=$!
trap 'kill $stubs' EXIT
for i in $(seq 100); do (echo > /dev/tcp/127.0.0.1/587) 2>/dev/null && break; sleep 0.2; done
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
cd tests/bin/Debug/net48
status=0
mono "$runner" AlneTor.Tests.dll -noshadow | tee "$work/out" || status=1
faketime -f '@2026-12-14 09:00:00' mono "$runner" AlneTor.Tests.dll -noshadow -trait Weekday=yes | tee -a "$work/out" || status=1
faketime -f '@2026-12-15 09:00:00' mono "$runner" AlneTor.Tests.dll -noshadow -trait Weekday=yes | tee -a "$work/out" || status=1
grep -o 'Total: [0-9]*, Errors: [0-9]*, Failed: [0-9]*' "$work/out" | awk -F'[:,] *' '{t+=$2; e+=$4; f+=$6} END {print t-e-f " passed, " e+f " failed"}'
exit $status
