#!/bin/bash
# Starts the program with its stand-ins: the printer (CUPS with cups-pdf), the SQL Server stand-in on the
# <instance> port of startup.xml (data under ~/.mut-sql) and the meter on COM1. On the first start it
# builds MU_NET.mdf from database/MU_NET.sql into the parent of the program's folder, where the program
# picks it up and attaches it. Needs a display (DISPLAY set, or run under xvfb-run -a).
set -euo pipefail
cd "$(dirname "$0")"
dotnet build PrireVik.sln -v q -nologo >/dev/null
gcc -shared -fPIC -o stubs/meter/ttyshim.so stubs/meter/ttyshim.c -ldl
bash stubs/printer/start.sh
BIN=src/PrireVik.MUT/bin/Debug/net48
SQL=stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll
ROOT=$HOME/.mut-sql
PORT=$(sed -n 's|.*<instance>.*,\([0-9]*\)</instance>.*|\1|p' $BIN/startup.xml)
PASSWORD=$(sed -n 's|.*<password>\(.*\)</password>.*|\1|p' $BIN/startup.xml)
[ -f $ROOT/DATA/MU_NET.mdf ] || [ -f $BIN/../MU_NET.mdf ] || dotnet $SQL --build-mdf database/MU_NET.sql $BIN/../MU_NET.mdf
dotnet $SQL --port $PORT --root $ROOT --password $PASSWORD & SQLPID=$!
python3 stubs/meter/meter.py --port COM1 --dir $BIN & METERPID=$!
trap 'kill $SQLPID $METERPID' EXIT
sleep 2
cd $BIN && LD_PRELOAD=$OLDPWD/stubs/meter/ttyshim.so MONO_IOMAP=all mono PrireVikMUT.exe
