#!/usr/bin/env bash
# Sets up on this machine the hosts two database plug-ins reach, for their runs and tests
# (.ci/run calls it before the tests; run it once by hand before starting the example program):
# - CODIAL (004) connects to the ODBC DSN "codial": a user DSN (~/.odbc.ini) on a local SQLite
#   database (Debian's unixodbc and libsqliteodbc) made from 004_ObvaNexDBCODIAL/db/codial.sql,
#   kept in $OBVANEX_CODIAL_DB (default ~/.obvanex/codial.db).
# - Hercule (015) connects to a Firebird server: Debian's firebird3.0-server, started here on
#   localhost:3050; SYSDBA's password is set to the one the plug-in logs in with when it is given
#   no user (masterkey).
# - Printing (017's and 018's windows): Debian's cups with printer-driver-cups-pdf, cupsd started
#   here, and a queue PDF, the default printer, that writes each print as a PDF under ~/PDF.
set -e
ROOT="$(cd "$(dirname "$0")/.." && pwd)"

Missing=""
for Package in unixodbc libsqliteodbc sqlite3 firebird3.0-server cups printer-driver-cups-pdf; do
    dpkg -s "$Package" >/dev/null 2>&1 || Missing="$Missing $Package"
done
if [ -n "$Missing" ]; then
    apt-get update -qq
    DEBIAN_FRONTEND=noninteractive apt-get install -y -qq $Missing >/dev/null
fi

# CODIAL
Db="${OBVANEX_CODIAL_DB:-$HOME/.obvanex/codial.db}"
mkdir -p "$(dirname "$Db")"
sqlite3 "$Db" < "$ROOT/004_ObvaNexDBCODIAL/db/codial.sql"
odbcinst -i -s -h -r >/dev/null <<EOF
[codial]
Driver=SQLite3
Database=$Db
EOF

# Hercule
service firebird3.0 start >/dev/null
for i in $(seq 1 30); do
    (exec 3<>/dev/tcp/127.0.0.1/3050) 2>/dev/null && break
    sleep 1
done
Probe="$(mktemp -u /tmp/obvanex-fb-XXXXXX).fdb"
if ! printf "CREATE DATABASE 'localhost:%s' USER 'SYSDBA' PASSWORD 'masterkey';\n" "$Probe" | isql-fb -q >/dev/null 2>&1; then
    . /etc/firebird/3.0/SYSDBA.password
    printf "CREATE DATABASE 'localhost:%s' USER 'SYSDBA' PASSWORD '%s';\nALTER USER SYSDBA PASSWORD 'masterkey';\nCOMMIT;\n" "$Probe" "$ISC_PASSWORD" | isql-fb -q
fi
printf "DROP DATABASE;\n" | isql-fb -q -user SYSDBA -password masterkey "localhost:$Probe"

# Printing
service cups start >/dev/null
for i in $(seq 1 30); do
    lpstat -r 2>/dev/null | grep -qx "scheduler is running" && break
    sleep 1
done
lpadmin -p PDF -v cups-pdf:/ -m lsb/usr/cups-pdf/CUPS-PDF_noopt.ppd -E
lpadmin -d PDF
