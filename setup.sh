#!/bin/bash
# Installs what the project needs from Debian's packages when it is missing.
set -e
need=()
[ -x /usr/bin/mono ] || need+=(mono-runtime)
[ -f /usr/lib/mono/4.5/Mono.Data.Sqlite.dll ] || need+=(libmono-sqlite4.0-cil)
[ -f /usr/lib/mono/4.5/System.Web.dll ] || need+=(libmono-system-web4.0-cil)
[ -f /usr/lib/mono/4.5/System.Web.Services.dll ] || need+=(libmono-system-web-services4.0-cil)
[ -x /usr/bin/mcs ] || need+=(mono-mcs)
[ -x /usr/bin/fastcgi-mono-server4 ] || need+=(mono-fastcgi-server4)
[ -x /usr/sbin/nginx ] || need+=(nginx-light)
[ -x /usr/bin/sqlite3 ] || need+=(sqlite3)
/usr/bin/python3 -c 'import aiosmtpd' 2>/dev/null || need+=(python3-aiosmtpd)
if [ ${#need[@]} -gt 0 ]; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq "${need[@]}" >/dev/null
fi
