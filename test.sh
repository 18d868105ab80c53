#!/usr/bin/env bash
# Installs what is missing (Mono, MariaDB), starts MariaDB, makes the database and its user,
# builds everything and runs the tests under Mono.
set -euo pipefail
cd "$(dirname "$0")"

if ! command -v mono >/dev/null || ! command -v mysqld >/dev/null; then
  apt-get update
  DEBIAN_FRONTEND=noninteractive apt-get install -y mono-complete mariadb-server
fi

if ! mariadb -e "SELECT 1" >/dev/null 2>&1; then
  service mariadb start || { (mysqld_safe >/dev/null 2>&1 &); sleep 8; }
fi
mariadb -e "CREATE DATABASE IF NOT EXISTS norsatra;
  CREATE USER IF NOT EXISTS 'norsatra'@'localhost' IDENTIFIED BY 'norsatra';
  GRANT ALL ON \`norsatra%\`.* TO 'norsatra'@'localhost';"
mariadb norsatra < db/mysql.sql

dotnet build NORSATRA.slnx -c Release -nologo -v q -clp:ErrorsOnly

export MONO_IOMAP=all LANG=es_ES.UTF-8
mono "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe" \
  tests/bin/Release/net48/NORSATRA.Tests.dll -noshadow | tee /tmp/norsatra-tests.log
grep -oE "Total: [0-9]+, Errors: [0-9]+, Failed: [0-9]+" /tmp/norsatra-tests.log | tail -1 |
  awk -F'[:,] *' '{ print "tests: " ($2 - $4 - $6) " passed, " ($4 + $6) " failed" }'
