#!/usr/bin/env bash
# Readies this machine for the program and its tests: installs what is missing of Mono, Xvfb,
# a Thai font and MariaDB, starts MariaDB, and makes the database orchid, its user and table
# OrchidHistory (src/OrchidHistory.sql) that the settings in src/App.config point at.
set -e
cd "$(dirname "$0")/.."
packages="mono-complete xvfb xauth fonts-thai-tlwg mariadb-server"
if ! dpkg -s $packages >/dev/null 2>&1; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $packages >/dev/null
fi
mariadb-admin ping >/dev/null 2>&1 || service mariadb start >/dev/null
mariadb -e "CREATE DATABASE IF NOT EXISTS orchid;
  CREATE USER IF NOT EXISTS 'orchid'@'localhost' IDENTIFIED BY 'orchid';
  GRANT ALL ON orchid.* TO 'orchid'@'localhost';"
mariadb orchid < src/OrchidHistory.sql
