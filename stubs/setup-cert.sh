#!/bin/bash
# Makes the SMTP stand-in's certificate for localhost in folder $1 (smtp.pfx), and trusts it. It is
# valid from 2026-01-01, so that the tests run under faketime on a past Monday can use it.
set -e
mkdir -p "$1"
faketime -f "@2026-01-01 00:00:00" openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=localhost/O=AlneTor stand-in $(date +%s%N)" -addext subjectAltName=DNS:localhost \
  -keyout "$1/smtp.key" -out "$1/smtp.crt" 2>/dev/null
openssl pkcs12 -export -in "$1/smtp.crt" -inkey "$1/smtp.key" -out "$1/smtp.pfx" -passout pass: \
  -certpbe PBE-SHA1-3DES -keypbe PBE-SHA1-3DES -macalg sha1
id=$(openssl x509 -in "$1/smtp.crt" -noout -fingerprint -sha1 | tr -dc '0-9A-F' | tail -c 12)
cp "$1/smtp.crt" "/usr/local/share/ca-certificates/alnetor-smtp-standin-$id.crt"
update-ca-certificates > /dev/null 2>&1
cert-sync --quiet /etc/ssl/certs/ca-certificates.crt > /dev/null
