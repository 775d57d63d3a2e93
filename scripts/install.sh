#!/usr/bin/env bash
# Installs the Debian packages that the build, the tests and the stand-ins need.
set -euo pipefail
packages=(mono-devel libmono-system-windows-forms4.0-cil libmono-system-web-services4.0-cil
          libmono-system-xml-linq4.0-cil libmono-sqlite4.0-cil libgdiplus fontconfig fonts-dejavu-core
          unixodbc unixodbc-dev gcc)
if ! dpkg -s "${packages[@]}" >/dev/null 2>&1; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq --no-install-recommends "${packages[@]}" >/dev/null
fi
