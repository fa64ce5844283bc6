#!/usr/bin/env bash
# Starts the stand-ins (see README) unless they run already: MariaDB (sql_mode MSSQL, strict) on
# 127.0.0.1:3307, the SQL Server relay on 127.0.0.1:1433 and the LINE / event receiver on
# 127.0.0.1:8095. Makes the databases tiger (src/Schema.sql) and bsuser (the Bosch stand-in,
# stubs/bosch.sql) when they are missing, or anew with "fresh", and writes the program's settings,
# pointing at these stand-ins, where none are saved yet.
set -e
here=$(cd "$(dirname "$0")" && pwd)
data=${STUB_DATA:-/tmp/tiger-stubs}
stubs="mono $here/bin/Debug/net48/Stubs.exe"
sql="mariadb -h127.0.0.1 -P1433 -uroot"
mkdir -p "$data/photo"
up() { for i in $(seq 60); do (echo > /dev/tcp/127.0.0.1/$1) 2>/dev/null && return 0; sleep 0.5; done; echo "port $1 did not open"; return 1; }
if ! (echo > /dev/tcp/127.0.0.1/3307) 2>/dev/null; then
  [ -d "$data/db" ] || mariadb-install-db --user=root --datadir="$data/db" > "$data/install.log"
  nohup mariadbd --user=root --datadir="$data/db" --port=3307 --bind-address=127.0.0.1 --socket="$data/sock" \
    --skip-grant-tables --skip-ssl --sql-mode=MSSQL,STRICT_ALL_TABLES > "$data/db.log" 2>&1 &
  up 3307
fi
(echo > /dev/tcp/127.0.0.1/1433) 2>/dev/null || { nohup $stubs sql > "$data/relay.log" 2>&1 & up 1433; }
(echo > /dev/tcp/127.0.0.1/8095) 2>/dev/null || { nohup $stubs receiver 8095 "$data/received.txt" > "$data/receiver.log" 2>&1 & up 8095; }
[ "$1" = fresh ] && $sql -e "drop database if exists tiger; drop database if exists bsuser"
if ! $sql -e "use tiger" 2>/dev/null; then
  $sql -e "create database tiger"
  $sql tiger < "$here/../src/Schema.sql"
  $sql tiger -e "update ZFM_ConfigServer set SetURL='http://127.0.0.1:8095/line', Path_server='$data/photo' where ID=1"
  $sql -e "create database bsuser"
  $sql bsuser < "$here/bosch.sql"
fi
reg="$HOME/.mono/registry/CurrentUser/software/tigerwebserverhk"
if [ ! -f "$reg/values.xml" ]; then
  mkdir -p "$reg"
  odbc="Driver={MariaDB Unicode};Server=127.0.0.1;Port=1433;User=root;Option=67108864"
  { echo "<values>"
    for kv in "adoConn=$odbc;Database=tiger" "sqlconBosch=$odbc;Database=bsuser" ckDB_Bosch=False xIp=127.0.0.1 \
      xPort=8090 xPortEhome=7660 EhomeKey= IP_Cloud=127.0.0.1 relogT1=01:00 relogT2=13:00 ckReboot=03:00; do
      echo "<value name=\"${kv%%=*}\" type=\"string\">${kv#*=}</value>"
    done
    echo "</values>"; } > "$reg/values.xml"
fi
