#!/usr/bin/env bash
# Installs the Debian packages that the build, the tests and the stand-ins need, then builds the
# text-driver stand-in and registers it with unixODBC under the Windows driver name.
set -euo pipefail
packages=(mono-devel libmono-system-windows-forms4.0-cil libmono-system-web-services4.0-cil
          libmono-system-xml-linq4.0-cil libmono-sqlite4.0-cil libgdiplus fontconfig fonts-dejavu-core
          unixodbc unixodbc-dev odbcinst gcc)
if ! dpkg -s "${packages[@]}" >/dev/null 2>&1; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq --no-install-recommends "${packages[@]}" >/dev/null
fi

root=$(cd "$(dirname "$0")/.." && pwd)
driver=/usr/local/lib/odbc-standin/libtextdriver.so
mkdir -p "$(dirname "$driver")"
gcc -shared -fPIC -O2 -Wall -o "$driver" "$root/stubs/TextDriver/textdriver.c"
if ! odbcinst -q -d -n "Microsoft Text Driver (*.txt; *.csv)" 2>/dev/null | grep -qx "Driver=$driver"; then
  printf '[Microsoft Text Driver (*.txt; *.csv)]\nDescription=Text driver stand-in (stubs/TextDriver)\nDriver=%s\n' "$driver" |
    odbcinst -i -d -r >/dev/null
fi
