#!/usr/bin/env bash
# Stand-in for Optima's SQL Server: starts the local PostgreSQL cluster when it is down and
# (re)creates the role and the two databases of src/App.config (configuration and demo company).
set -e
here=$(cd "$(dirname "$0")" && pwd)
pg() { runuser -u postgres -- "$@"; }
pg_lsclusters -h | grep -q online || pg_ctlcluster "$(pg_lsclusters -h | awk 'NR==1{print $1}')" main start
until pg pg_isready -q; do sleep 1; done
pg psql -q -v ON_ERROR_STOP=1 <<SQL
set client_min_messages = warning;
drop database if exists cdn_knf_konfiguracja;
drop database if exists cdn_demo;
drop role if exists optima;
create role optima login password 'optima';
create database cdn_knf_konfiguracja owner optima;
create database cdn_demo owner optima;
SQL
export PGPASSWORD=optima
psql -q -v ON_ERROR_STOP=1 -h localhost -U optima -d cdn_knf_konfiguracja -f "$here/sql/konfiguracja.sql"
psql -q -v ON_ERROR_STOP=1 -h localhost -U optima -d cdn_demo -f "$here/sql/firma.sql"
