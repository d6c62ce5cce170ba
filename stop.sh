#!/usr/bin/env bash
# Stops what start.sh started: nginx, the FastCGI server and (unless --site is given) MariaDB when start.sh
# started it.
run=/tmp/backend-site
for f in nginx fastcgi; do
  if [ -f "$run/$f.pid" ]; then
    pid=$(cat "$run/$f.pid")
    # Only a process of that name: a pid file left from before a restart may name another process.
    grep -q "$f" "/proc/$pid/cmdline" 2>/dev/null && kill "$pid"
    for i in $(seq 20); do kill -0 "$pid" 2>/dev/null || break; sleep 0.5; done
    rm -f "$run/$f.pid"
  fi
done
if [ "$1" != "--site" ] && [ -f "$run/mariadb.started" ]; then
  service mariadb stop </dev/null >>"$run/mariadb.log" 2>&1 || true
  rm -f "$run/mariadb.started"
fi
exit 0
