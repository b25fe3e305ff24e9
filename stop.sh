#!/bin/bash
# Stops what start.sh started (same RUN).
ROOT=$(cd "$(dirname "$0")" && pwd)
RUN=${RUN:-$ROOT/.run}
[ -f "$RUN/nginx/nginx.pid" ] && kill "$(cat "$RUN/nginx/nginx.pid")" 2>/dev/null
for p in fastcgi smtp licence; do
  [ -f "$RUN/$p.pid" ] && kill -- -"$(cat "$RUN/$p.pid")" 2>/dev/null
  rm -f "$RUN/$p.pid"
done
exit 0
