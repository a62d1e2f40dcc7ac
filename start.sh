#!/usr/bin/env bash
# Starts TalneVio here: the SQL Server stand-in on 127.0.0.1:11433 with its data in run/data (the destination
# TalneVio is made from src/Destination.sql on first use, its resource_path set to run/resources; the legacy
# database is the catalog Legacy; the text source is the folder run/data/Text), then TalneVio under Mono.
set -e
cd "$(dirname "$0")"
dotnet build src/TalneVio.vbproj -v q -nologo -clp:ErrorsOnly && dotnet build stubs/SqlServer/SqlServer.vbproj -v q -nologo -clp:ErrorsOnly
mkdir -p run/data/Text run/resources
cp -n src/schema.ini run/data/Text/ || true
mono stubs/SqlServer/bin/Debug/net48/SqlServer.exe 11433 run/data src/Destination.sql | (read -r line; echo "SQL Server stand-in: $line"; cat) &
trap 'kill %1 2>/dev/null; pkill -f "SqlServer.exe 11433" || true' EXIT
sleep 2
echo "UPDATE Options SET OptionValue = '$PWD/run/resources' WHERE OptionKey = 'resource_path'" |
    isql -k -b -e "Driver={FreeTDS};Server=127.0.0.1;Port=11433;Database=TalneVio;UID=talnevio;PWD=talnevio;TDS_Version=7.2"
MONO_IOMAP=all LANG=en_US.UTF-8 mono src/bin/Debug/net48/TalneVio.exe
