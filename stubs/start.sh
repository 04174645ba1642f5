#!/usr/bin/env bash
# Starts what MPGCal's example and tests need, afresh: PostgreSQL with an empty database mpgcal made from
# src/schema.sql, and the Google server stand-in (build it first) on 127.0.0.1:8443, its log in google-server.log.
# The stand-in's certificate, for Google's two hosts, is signed by a local CA made here and trusted for Mono.
set -e
cd "$(dirname "$0")/.."
if [ ! -f stubs/certs/server.pfx ]; then
  mkdir -p stubs/certs && cd stubs/certs
  openssl req -x509 -newkey rsa:2048 -nodes -days 3650 -subj "/CN=MPGCal local CA $(date +%s)" -keyout ca.key -out ca.crt
  openssl req -newkey rsa:2048 -nodes -subj /CN=www.googleapis.com -keyout server.key -out server.csr
  echo subjectAltName=DNS:oauth2.googleapis.com,DNS:www.googleapis.com > san.ext
  openssl x509 -req -days 3650 -in server.csr -CA ca.crt -CAkey ca.key -CAcreateserial -extfile san.ext -out server.crt
  openssl pkcs12 -export -certpbe PBE-SHA1-3DES -keypbe PBE-SHA1-3DES -macalg sha1 -passout pass: -inkey server.key -in server.crt -out server.pfx
  cd ../..
fi
cert-sync --user stubs/certs/ca.crt > /dev/null
pg_ctlcluster 15 main start > /dev/null 2>&1 || true
su postgres -c "psql -q" <<'SQL'
DROP DATABASE IF EXISTS mpgcal;
DROP ROLE IF EXISTS mpgcal;
CREATE ROLE mpgcal LOGIN PASSWORD 'mpgcal';
CREATE DATABASE mpgcal OWNER mpgcal;
SQL
PGPASSWORD=mpgcal psql -q -h 127.0.0.1 -U mpgcal -f src/schema.sql mpgcal
pkill -f GoogleServer.exe || true
nohup mono stubs/GoogleServer/bin/Debug/net48/GoogleServer.exe 8443 --page-size 2 \
  --calendar practitioner@example.com --calendar tests@example.com > google-server.log 2>&1 &
sleep 2
