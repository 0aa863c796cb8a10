#!/usr/bin/env bash
# Starts IndustryMain.exe the way its users do, against the stand-ins on this machine:
#   bash start.sh                        the start with no argument (a person's)
#   bash start.sh "<argument string>"    Industry.exe's start: fields joined by ÿ (Chr(255))
# Needs a build (dotnet build IndustryMain.slnx) and an X display (DISPLAY).
set -eu
cd "$(dirname "$0")"
app=src/bin/Debug/net48
stubs() { echo "stubs/$1/bin/Debug/net48/$1.exe"; }
export MONO_IOMAP=all
# RarStrategy opens HKLM\SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths; Mono keeps HKLM here.
mkdir -p "/etc/mono/registry/LocalMachine/software/microsoft/windows/currentversion/app paths"
# Mono names every other process after its binary: started through a copy of Mono named
# IndustryMain, a second running instance is seen by the program's check, as on Windows.
[ -f $app/IndustryMain ] || cp /usr/bin/mono-sgen $app/IndustryMain
data=${INDUSTRY_DATA:-/tmp/industrymain-data}
fresh=0; [ -d "$data" ] || fresh=1
mono "$(stubs SqlServer)" "$data" & sql=$!
mono "$(stubs TsService)" 7700 > /dev/null & ts=$!
trap 'kill $sql $ts' EXIT
sleep 2
if [ $fresh = 1 ]; then
  mono "$(stubs SqlCmd)" TS_ACME_1_0000 "$(cat src/Schema.sql)"
  mono "$(stubs SqlCmd)" TS_ACME_1_0000 "INSERT INTO pub.tblFiscalYears (FiscalYear, IsCurrent) VALUES (@Year, @IsCurrent)" Year=1399 IsCurrent=1
fi
$app/IndustryMain $app/IndustryMain.exe "$@"
