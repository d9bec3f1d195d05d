#!/usr/bin/env bash
# Builds and runs the tests on a throwaway PostgreSQL that listens on 127.0.0.1 only, then stops it.
set -eu
bin=$(dirname "$(command -v pg_ctl || ls /usr/lib/postgresql/*/bin/pg_ctl | tail -n 1)")
cd "$(dirname "$0")/.."
port=${COURIER_TEST_PORT:-55439}
dir=$(mktemp -d)
as_db() { if [ "$(id -u)" = 0 ]; then su postgres -s /bin/sh -c "$1"; else sh -c "$1"; fi; }
[ "$(id -u)" = 0 ] && chown postgres "$dir"
as_db "$bin/initdb -D $dir/data -U courier --auth=trust >/dev/null"
as_db "$bin/pg_ctl -D $dir/data -l $dir/log -o '-c listen_addresses=127.0.0.1 -p $port -k $dir' -w start >/dev/null"
trap 'as_db "$bin/pg_ctl -D $dir/data -m fast stop >/dev/null"; rm -rf "$dir"' EXIT
unset DISPLAY
COURIER_DB="Host=127.0.0.1;Port=$port;Username=courier;Database=postgres" dotnet test tests/CourierService.Tests.vbproj
