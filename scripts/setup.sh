#!/usr/bin/env bash
# Installs Mono, PostgreSQL and its ODBC driver where they are missing, starts PostgreSQL and
# creates the role and database "backend" (password "backend") that the tests and the example use.
set -e
if ! dpkg -s mono-complete postgresql odbc-postgresql unixodbc >/dev/null 2>&1; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mono-complete postgresql odbc-postgresql unixodbc >/dev/null
fi
version=$(ls /usr/lib/postgresql | sort -n | tail -n 1)
pg_lsclusters -h | grep -q "^$version main" || pg_createcluster "$version" main >/dev/null
pg_ctlcluster "$version" main status >/dev/null 2>&1 || pg_ctlcluster "$version" main start
sql() { su postgres -c "psql -qtAX -c \"$1\""; }
[ "$(sql "select 1 from pg_roles where rolname='backend'")" = 1 ] || sql "create role backend login password 'backend'"
[ "$(sql "select 1 from pg_database where datname='backend'")" = 1 ] || sql "create database backend owner backend"
