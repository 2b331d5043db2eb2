#!/bin/bash
# Stands in for: starting the SAP HANA server. Starts MariaDB (data in $HANA_DATA, default
# /tmp/hana-stand-in, made on the first run; it listens on its socket only) with HANA-like options
# (server.cnf), builds the ODBC driver (hdbodbc.c), creates the SYS views and the SYSTEM user
# (sys.sql), the SAP demo company (company.sql), and starts proxy.py on 127.0.0.1:3306. Does
# nothing that is already done. ODBC programs need ODBCSYSINI=<this folder> to find the HDBODBC /
# HDBODBC32 drivers (odbcinst.ini).
set -e
HERE=$(cd "$(dirname "$0")" && pwd)
D=${HANA_DATA:-/tmp/hana-stand-in}
SOCK=$D/mysqld.sock
mkdir -p "$D"
exec 9>"$D/start.lock"; flock 9   # one start at a time (test runs may overlap)
# The ODBC driver that odbcinst.ini names: MariaDB's, repaired by hdbodbc.c (read why there);
# built at a fixed path, since odbcinst.ini needs one whatever folder the repo is in.
SO=/tmp/hdbodbc/libhdbodbc.so ODBCLIB=/usr/lib/$(gcc -print-multiarch)/odbc
if [ ! -f "$SO" ] || [ "$HERE/hdbodbc.c" -nt "$SO" ]; then
  mkdir -p "${SO%/*}"
  gcc -O2 -fPIC -shared -o "$SO.$$" "$HERE/hdbodbc.c" -Wl,--no-as-needed -L"$ODBCLIB" \
    -l:libmaodbc.so -Wl,-rpath,"$ODBCLIB" -l:libmariadb.so.3
  mv -f "$SO.$$" "$SO"
fi
OPTS=(--defaults-file="$HERE/server.cnf" --datadir="$D/db" --user="$(id -un)")
if [ ! -d "$D/db/mysql" ]; then
  mariadb-install-db "${OPTS[@]}" --skip-test-db --auth-root-authentication-method=socket \
    >"$D/install.log" 2>&1 || { cat "$D/install.log"; exit 1; }
fi
up() { mariadb-admin --no-defaults --socket="$SOCK" -uroot ping >/dev/null 2>&1; }
if ! up; then
  setsid mariadbd "${OPTS[@]}" --socket="$SOCK" --pid-file="$D/mysqld.pid" \
    --log-error="$D/mysqld.log" </dev/null >/dev/null 2>&1 9>&- &
  for i in $(seq 60); do up && break; sleep 0.5; done
  up || { echo "MariaDB did not start, see $D/mysqld.log"; tail "$D/mysqld.log"; exit 1; }
fi
mariadb --no-defaults --socket="$SOCK" -uroot <"$HERE/sys.sql"
mariadb --no-defaults --socket="$SOCK" -uroot -e 'USE SBODEMO' 2>/dev/null ||
  mariadb --no-defaults --socket="$SOCK" -uroot <"$HERE/company.sql"   # the SAP demo company
proxy() { [ -f "$D/proxy.pid" ] && kill -0 "$(cat "$D/proxy.pid")" 2>/dev/null &&
  (exec 3<>/dev/tcp/127.0.0.1/${HANA_PORT:-3306}) 2>/dev/null; }
if ! proxy; then
  setsid python3 "$HERE/proxy.py" "$SOCK" </dev/null >>"$D/proxy.log" 2>&1 9>&- &
  echo $! >"$D/proxy.pid"
  for i in $(seq 40); do proxy && break; sleep 0.25; done
  proxy || { echo "proxy did not start, see $D/proxy.log"; tail "$D/proxy.log"; exit 1; }
fi
echo "HANA stand-in up on 127.0.0.1:${HANA_PORT:-3306} (UID=SYSTEM;PWD=hana); ODBCSYSINI=$HERE"
