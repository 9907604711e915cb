#!/usr/bin/env bash
# Brings up this machine's PostgreSQL cluster and the database named by the first argument
# (default bookingkiosk), owned by the role kiosk (password kiosk), with the library's schema loaded.
set -eu
db=${1:-bookingkiosk}
schema=$(cd "$(dirname "$0")/.." && pwd)/libBookingKiosk/schema.sql
pg_ctlcluster 15 main start >/dev/null 2>&1 || true
until pg_isready -q -h localhost; do sleep 0.2; done
asadmin() { runuser -u postgres -- psql -qtAX -v ON_ERROR_STOP=1 "$@"; }
[ -n "$(asadmin -c "SELECT 1 FROM pg_roles WHERE rolname = 'kiosk'")" ] || asadmin -c "CREATE ROLE kiosk LOGIN PASSWORD 'kiosk'"
[ -n "$(asadmin -c "SELECT 1 FROM pg_database WHERE datname = '$db'")" ] || asadmin -c "CREATE DATABASE $db OWNER kiosk"
PGPASSWORD=kiosk PGOPTIONS=--client-min-messages=warning psql -qX -v ON_ERROR_STOP=1 -h localhost -U kiosk -d "$db" -f "$schema"
