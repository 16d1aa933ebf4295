#!/bin/bash
# Runs the command it is given with ROWGUIDSAMPLE_DB set to a throwaway PostgreSQL server on a local
# port that holds the GuidTest table, and stops the server after. Installs Mono and PostgreSQL from
# Debian's packages when they are missing. The data stays in /tmp/rowguidsample-pg between runs.
set -e
cd "$(dirname "$0")"
if ! command -v mono >/dev/null || ! ls /usr/lib/postgresql/*/bin/initdb >/dev/null 2>&1; then
  apt-get update
  DEBIAN_FRONTEND=noninteractive apt-get install -y mono-complete postgresql
fi
bin=$(ls -d /usr/lib/postgresql/*/bin | tail -1)
data=/tmp/rowguidsample-pg
port=54329
if [ ! -d $data/cluster ]; then
  install -d -o postgres $data
  runuser -u postgres -- $bin/initdb -A trust -D $data/cluster >/dev/null
fi
runuser -u postgres -- $bin/pg_ctl -D $data/cluster -l $data/log -w \
  -o "-p $port -k $data -c listen_addresses=localhost" start >/dev/null
trap "runuser -u postgres -- $bin/pg_ctl -D $data/cluster -m fast -w stop >/dev/null" EXIT
if $bin/createdb -h localhost -p $port -U postgres guidtest 2>/dev/null; then
  $bin/psql -q -h localhost -p $port -U postgres -d guidtest < src/GuidTest.sql
fi
export ROWGUIDSAMPLE_DB="Host=localhost;Port=$port;Username=postgres;Database=guidtest"
"$@"
