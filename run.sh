#!/usr/bin/env bash
# ./run.sh test    installs what is missing, starts the database, builds and runs the tests
# ./run.sh example starts the database when it is not running, builds and runs the example
set -euo pipefail
cd "$(dirname "$0")"
ROOT=$PWD
PORT=3307
DATA=$ROOT/.mariadb
SOCK=/tmp/dllconnection-$PORT.sock
PWD_GENERAL='<DB_PASSWORD_GENERAL>'

PKGS="mono-devel libmono-system-windows-forms4.0-cil libmono-system-data4.0-cil mariadb-server odbc-mariadb unixodbc xvfb xauth"
MISSING=$(for p in $PKGS; do dpkg -s "$p" >/dev/null 2>&1 || echo "$p"; done)
if [ -n "$MISSING" ]; then
    apt-get update -q
    DEBIAN_FRONTEND=noninteractive apt-get install -y -q $MISSING
fi

# the project's MariaDB server on 127.0.0.1:$PORT, data in .mariadb/
if ! mariadb-admin -h127.0.0.1 -P$PORT -uroot -p"$PWD_GENERAL" ping >/dev/null 2>&1; then
    [ -d "$DATA/mysql" ] || mariadb-install-db --datadir="$DATA" --user=root --auth-root-authentication-method=normal >/dev/null 2>&1
    nohup mariadbd --datadir="$DATA" --port=$PORT --bind-address=127.0.0.1 --skip-name-resolve --socket="$SOCK" \
        --user=root --log-error="$DATA/error.log" >/dev/null 2>&1 &
    for i in $(seq 60); do mariadb-admin --socket="$SOCK" ping >/dev/null 2>&1 && break; sleep 1; done
    mariadb --socket="$SOCK" -uroot <<SQL
CREATE OR REPLACE USER 'root'@'127.0.0.1' IDENTIFIED BY '$PWD_GENERAL';
GRANT ALL PRIVILEGES ON *.* TO 'root'@'127.0.0.1' WITH GRANT OPTION;
SQL
fi
mariadb -h127.0.0.1 -P$PORT -uroot -p"$PWD_GENERAL" < src/schema.sql

# stand-ins: the ODBC driver registration and the connector's registry entry
export ODBCSYSINI=$ROOT/stubs MONO_REGISTRY_PATH=$ROOT/stubs/registry MONO_IOMAP=all

case "${1:-}" in
    test)
        xvfb-run -a dotnet test tests/DLLConnection.Tests/DLLConnection.Tests.vbproj ;;
    example)
        dotnet build example/Example.vbproj
        cd example/bin/Debug/net48
        if [ -n "${DISPLAY:-}" ]; then mono Example.exe; else xvfb-run -a mono Example.exe; fi ;;
    *)
        echo "usage: $0 test|example" >&2; exit 2 ;;
esac
