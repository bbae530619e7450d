#!/usr/bin/env bash
# Installs what is missing, starts PostgreSQL 15 with the project's role, databases and schema,
# and builds the serial-port stand-in (stubs/handy/ptymodem.so). Sourced by test.sh and start.sh.
set -euo pipefail
ROOT="$(cd "$(dirname "${BASH_SOURCE[0]}")" && pwd)"

need=()
for p in mono-complete xvfb xauth lrzsz socat fonts-ipafont-gothic postgresql-15 gcc; do
    dpkg -s "$p" >/dev/null 2>&1 || need+=("$p")
done
if [ ${#need[@]} -gt 0 ]; then
    apt-get update -qq
    DEBIAN_FRONTEND=noninteractive apt-get install -y -qq "${need[@]}" >/dev/null
fi

# a lock left by a server that has ended does not count, though its PID may live on (a zombie, another process):
# only a server that answers on its socket
answers() { socat -u OPEN:/dev/null UNIX-CONNECT:"$1" 2>/dev/null; }

if ! pg_lsclusters -h | grep -q '^15 *main.*online'; then
    sock=/var/run/postgresql/.s.PGSQL.5432
    answers $sock || rm -f "$sock.lock"
    pg_ctlcluster 15 main start
fi
as_pg() { su postgres -c "psql -qtAX $*"; }
[ "$(as_pg "-c \"SELECT 1 FROM pg_roles WHERE rolname = 'daldevia'\"")" = 1 ] ||
    as_pg "-c \"CREATE ROLE daldevia LOGIN PASSWORD 'daldevia'\""
for db in daldevia daldevia_test; do
    [ "$(as_pg "-c \"SELECT 1 FROM pg_database WHERE datname = '$db'\"")" = 1 ] ||
        as_pg "-c \"CREATE DATABASE $db OWNER daldevia ENCODING 'UTF8' TEMPLATE template0\""
    PGOPTIONS=--client-min-messages=warning PGPASSWORD=daldevia psql -qX -h localhost -U daldevia -d "$db" -v ON_ERROR_STOP=1 \
        -f "$ROOT/src/SQL/DALDEVIA.sql" >/dev/null
done

gcc -shared -fPIC -O2 -o "$ROOT/stubs/handy/ptymodem.so" "$ROOT/stubs/handy/ptymodem.c" -ldl

# a display for the program and the tests: the one given, or an Xvfb of our own
if [ -z "${DISPLAY:-}" ]; then
    export DISPLAY=:77
    if ! answers /tmp/.X11-unix/X77; then
        rm -f /tmp/.X77-lock /tmp/.X11-unix/X77
        Xvfb "$DISPLAY" -screen 0 1280x1024x24 -nolisten tcp >/dev/null 2>&1 &
        for i in $(seq 50); do answers /tmp/.X11-unix/X77 && break; sleep 0.2; done
    fi
fi
export MONO_IOMAP=all
# Mono's Encoding.Default follows the locale: HtRecv.txt and Handy.Log keep their Japanese only in a UTF-8 one
export LC_ALL=C.UTF-8
