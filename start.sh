#!/bin/bash
# Builds the service and the stand-ins, starts the SQL Server and OnBase stand-ins on 127.0.0.1 with
# the PowerShell stand-in on PATH, then runs the service in the foreground under Mono.
# "start.sh test" runs the tests instead, on a new data folder. The stand-ins stop with it.
set -e
cd "$(dirname "$0")"
data=/var/lib/edkb02dmsil
export MONO_IOMAP=all PATH="$PWD/stubs/PowerShell:$PATH"
for project in tests/Tests.vbproj stubs/SqlServer/SqlServer.vbproj stubs/OnBase/OnBase.vbproj; do
    dotnet build "$project" -nologo -v q
done
[ "$1" = test ] && rm -rf $data
mkdir -p $data/temp $data/office $data/watch
cp 002_EDKB02DMS/src/ExcelWerte.csv $data/
trap 'kill $(jobs -p) 2>/dev/null' EXIT
mono stubs/SqlServer/bin/Debug/net48/SqlServer.exe 14330 002_EDKB02DMS/src/EDOKA.sql $data/edoka.db &
mono stubs/OnBase/bin/Debug/net48/OnBase.exe http://127.0.0.1:18080/ $data/onbase &
sleep 2
if [ "$1" = test ]; then
    mono tests/bin/Debug/net48/xunit.console.exe tests/bin/Debug/net48/Tests.dll -noappdomain -parallel none
else
    mono 002_EDKB02DMS/src/bin/Debug/net48/EDKB02DMS.exe
fi
