#!/usr/bin/env bash
# Starts the booking kiosk service as its users run it, with what it needs on this machine:
# PostgreSQL with the schema and the rows a start needs (a site, this machine's station, the
# SiteOptions settings, a few people to book to), the front end's stand-in (a process named
# Lockdown), the serial device stand-ins, then the service under mono-service in the foreground.
# The bill device and the coin type's device are present from the start (their files made if missing).
# Ctrl-C or TERM stops the service (OnStop runs) and the stand-ins with it.
# Settings: KIOSK_PORT (8090), KIOSK_COIN_TYPE (2 ccTalk, 1 MEI HII, 0 HW200),
# KIOSK_DEVICES (/tmp/kiosk-devices, the stand-in devices' files), KIOSK_RUN (/tmp/kiosk-run).
set -eu
here=$(cd "$(dirname "$0")" && pwd)
port=${KIOSK_PORT:-8090}
coin=${KIOSK_COIN_TYPE:-2}
export KIOSK_DEVICES=${KIOSK_DEVICES:-/tmp/kiosk-devices}
run=${KIOSK_RUN:-/tmp/kiosk-run}
bin=$here/../serBookingKiosk/bin/Debug/net48
mkdir -p "$KIOSK_DEVICES" "$run"
coin_devices=(hw200 hii cctalk)
for device in bill "${coin_devices[$coin]}"; do
    [ -e "$KIOSK_DEVICES/$device" ] || : > "$KIOSK_DEVICES/$device"
done
dotnet build "$here/../BookingKiosk.sln" -nologo -v q >/dev/null
bash "$here/database.sh" bookingkiosk
PGPASSWORD=kiosk psql -qX -v ON_ERROR_STOP=1 -h localhost -U kiosk -d bookingkiosk \
    -v station="$(hostname)" -v port="$port" -v coin="$coin" <<'SQL'
INSERT INTO sites VALUES (1, 'Main', 'BookingKiosk') ON CONFLICT (site_id) DO NOTHING;
INSERT INTO stations VALUES (1, :'station') ON CONFLICT (station_id) DO UPDATE SET name = EXCLUDED.name;
INSERT INTO entities VALUES (1001, 'Alex Example'), (1002, 'Sam Example') ON CONFLICT DO NOTHING;
INSERT INTO registry VALUES (0, 1, 0, 0, 'DefaultSiteID', '1'),
    (1, 1, 1, 0, 'EnableBookingKiosk', 'True'), (1, 1, 1, 0, 'KioskBillAcceptorEnable', 'True'),
    (1, 1, 1, 0, 'ATMBillAcceptorEnable', 'True'), (1, 1, 1, 0, 'KioskCoinEnable', 'True'),
    (1, 1, 1, 0, 'CoinEnable', 'True'), (1, 1, 1, 0, 'KioskCoinType', :'coin'),
    (1, 1, 1, 0, 'KioskCoinPort', '1'), (1, 1, 1, 0, 'KioskPort', :'port'),
    (1, 1, 1, 0, 'KioskCashDrawer', '1'), (1, 1, 1, 0, 'Accept1', 'True'), (1, 1, 1, 0, 'Accept2', 'True'),
    (1, 1, 1, 0, 'Accept5', 'True'), (1, 1, 1, 0, 'Accept10', 'True'), (1, 1, 1, 0, 'Accept20', 'True'),
    (1, 1, 1, 0, 'Accept50', 'True'), (1, 1, 1, 0, 'Accept100', 'True')
ON CONFLICT (site_id, app_id, station_id, user_id, name) DO UPDATE SET value = EXCLUDED.value;
SQL
cp /bin/sleep "$run/Lockdown"
"$run/Lockdown" infinity &
frontend=$!
setsid bash "$here/serial-devices.sh" "$run" &
devices=$!
rm -f "$bin/service.lock"
setsid bash "$here/service.sh" "$bin" &
service=$!
stop() { [ -s "$bin/service.lock" ] && kill "$(cat "$bin/service.lock")" 2>/dev/null; wait $service; }
finish() { set +e; kill $frontend; kill -- -$devices; } 2>/dev/null
trap finish EXIT
trap 'stop; exit 0' INT TERM
echo "Booking kiosk service on http://localhost:$port/BookingKiosk (log in $bin); Ctrl-C stops it."
wait $service
