#!/bin/bash
# ./run.sh test: builds and runs the tests; ./run.sh start: builds and starts the program.
# Both first start what stands in for the hosts this machine lacks: Xvfb with openbox (when no
# DISPLAY is set), the SQL Server stand-in stubs/mssql on 127.0.0.1:14330 and Debian's pyftpdlib
# on 127.0.0.1:2121 (user ceneo, password haslo, root /tmp/jk_ceneo), and the folders
# /tmp/jk_ceneo/{eksport,wyslane,log,zdjecia} for the program's settings.
set -e
cd "$(dirname "$0")"
dotnet build tests/JKEksportCeneo.Tests.vbproj -nologo -v q
export MONO_IOMAP=all
trap 'kill $(jobs -p) 2>/dev/null' EXIT
if [ -z "$DISPLAY" ]; then
  export DISPLAY=:77
  Xvfb $DISPLAY -screen 0 1024x768x24 & sleep 1
  openbox & 
fi
mkdir -p /tmp/jk_ceneo/{eksport,wyslane,log,zdjecia}
python3 stubs/mssql/server.py 14330 &
/usr/bin/python3 -m pyftpdlib -i 127.0.0.1 -p 2121 -u ceneo -P haslo -d /tmp/jk_ceneo -w 2>/dev/null &
sleep 2
if [ "$1" = test ]; then
  mono ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe \
    tests/bin/Debug/net48/JKEksportCeneo.Tests.dll -parallel none -noappdomain
else
  mono src/bin/Debug/net48/JKEksportCeneo.exe
fi
