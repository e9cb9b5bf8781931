#!/bin/bash
# Starts on this machine what the client talks to, installing from Debian what is missing:
# PostgreSQL with the shop database (behind the SQL Server stand-in), RabbitMQ with the QA
# broker's user, the cloud and local-services stand-in, and the launched-program stand-in laid out
# under the application path. It builds the solution. The database is made once, from the schema.
set -euo pipefail
cd "$(dirname "$0")"
WNS=/var/lib/wns
PG=/usr/lib/postgresql/15/bin
export PGOPTIONS="-c client_min_messages=warning"

need=()
command -v mono >/dev/null || need+=(mono-devel)
command -v rabbitmq-server >/dev/null || need+=(rabbitmq-server)
[ -x $PG/postgres ] || need+=(postgresql-15)
command -v curl >/dev/null || need+=(curl)
if [ ${#need[@]} -gt 0 ]; then
  apt-get update -q && DEBIAN_FRONTEND=noninteractive apt-get install -y -q "${need[@]}"
fi
# The code names the QA broker's host; here it is this machine.
grep -q 'wns-qa.vendor.example' /etc/hosts || echo '127.0.0.1 wns-qa.vendor.example' >> /etc/hosts
mkdir -p $WNS

# PostgreSQL: the shop database rpos7, owned by the user of the RPOS7 connection string.
if [ ! -f $WNS/pg/PG_VERSION ]; then
  install -d -o postgres $WNS/pg
  runuser -u postgres -- $PG/initdb -D $WNS/pg -A trust >/dev/null
fi
# A server that an earlier session left is ended, but its process may linger and keep its lock
# files looking alive: the lock files go whenever no server answers.
if ! $PG/pg_isready -q -h 127.0.0.1; then
  rm -f $WNS/pg/postmaster.pid /tmp/.s.PGSQL.5432.lock
  runuser -u postgres -- $PG/pg_ctl -D $WNS/pg -l $WNS/pg/server.log -o "-h 127.0.0.1 -k /tmp" -w start >/dev/null
fi
if ! psql -h 127.0.0.1 -U postgres -Atc "SELECT 1 FROM pg_database WHERE datname='rpos7'" | grep -q 1; then
  psql -q -h 127.0.0.1 -U postgres -c "DROP ROLE IF EXISTS wns" -c "CREATE ROLE wns LOGIN PASSWORD 'wns_local'" -c "CREATE DATABASE rpos7 OWNER wns"
  psql -q -h 127.0.0.1 -U wns -d rpos7 -v ON_ERROR_STOP=1 -f src/schema.sql
fi
psql -q -h 127.0.0.1 -U wns -d rpos7 -v ON_ERROR_STOP=1 -f stubs/SqlServerStandIn/standin.sql

# RabbitMQ: user client with the QA password constant as MessageListener writes it.
if ! rabbitmqctl -q status >/dev/null 2>&1; then
  nohup rabbitmq-server >$WNS/rabbitmq.log 2>&1 &
  for _ in $(seq 60); do rabbitmqctl -q await_startup 2>/dev/null && break; sleep 1; done
fi
rabbitmqctl -q add_user client '<QA_SERVER_PASSWORD>' 2>/dev/null || rabbitmqctl -q change_password client '<QA_SERVER_PASSWORD>'
rabbitmqctl -q set_permissions -p / client '.*' '.*' '.*'

dotnet build -v q -nologo -clp:ErrorsOnly wnscommunication.slnx

# The cloud and local-services stand-in, recording requests in $WNS/requests.log.
if ! curl -s -o /dev/null http://localhost:8778/; then
  nohup mono stubs/CloudServer/bin/Debug/net48/CloudServer.exe $WNS/requests.log >$WNS/cloudserver.log 2>&1 &
  for _ in $(seq 50); do curl -s -o /dev/null http://localhost:8778/ && break; sleep 0.2; done
fi

# The launched programs, under the application path (RPOS7PATH), recording in $WNS/launched.log.
for exe in Initializer.exe wns/ToastTOS.exe Binn/RayMediTACC.exe ConnectPlusWebSync.exe; do
  install -D -m 755 stubs/launched-program.sh $WNS/RPOS7/$exe
done
echo "services are up"
