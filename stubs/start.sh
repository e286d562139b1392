#!/usr/bin/env bash
# Starts the stand-ins the service needs: PostgreSQL 15 with the edoka database made anew from
# src/edoka.sql, and the SQL Server stand-in on 127.0.0.1:1433 (log: /tmp/sqlserver-standin.log).
# Needs the build (dotnet build stubs/SqlServer/SqlServer.vbproj) and root, as PostgreSQL's owner.
set -e
cd "$(dirname "$0")/.."
pg_lsclusters -h | grep -q '^15 *main' || pg_createcluster 15 main
hba=/etc/postgresql/15/main/pg_hba.conf
grep -q '^host all all 127.0.0.1/32 trust' "$hba" || sed -i '1i host all all 127.0.0.1/32 trust' "$hba"
pg_ctlcluster 15 main status >/dev/null 2>&1 || pg_ctlcluster 15 main start
pg_ctlcluster 15 main reload
psql="psql -h 127.0.0.1 -U postgres -v ON_ERROR_STOP=1 -q"
until $psql -c 'select 1' >/dev/null 2>&1; do sleep 0.5; done
pkill -f SqlServer.dll || true
$psql -c 'drop database if exists edoka with (force)' -c 'create database edoka'
$psql -d edoka -f src/edoka.sql
nohup dotnet stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll 1433 \
    "Host=127.0.0.1;Username=postgres;Database=edoka;Search Path=dbo,public" >/tmp/sqlserver-standin.log 2>&1 &
until (exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null; do sleep 0.5; done
