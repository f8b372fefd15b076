#!/bin/bash
# Starts AlneTor together with the stand-ins for SQL Server and SMTP from stubs/ (see README.md).
set -e
cd "$(dirname "$0")"
dotnet build src/AlneTor.vbproj -v q -nologo
dotnet build stubs/AlneTorStubs.vbproj -v q -nologo
mkdir -p data/downloads data/imports data/imported data/exports data/uploads data/mail
[ -f data/cert/smtp.pfx ] || bash stubs/setup-cert.sh data/cert
mono stubs/bin/Debug/net48/AlneTorStubs.exe data/jalrolia.sqlite src/Schema.sql data/mail data/cert/smtp.pfx &
stubs=$!
trap 'kill $stubs' EXIT
for i in $(seq 100); do (echo > /dev/tcp/127.0.0.1/587) 2>/dev/null && break; sleep 0.2; done
mono src/bin/Debug/net48/AlneTor.exe
