#!/usr/bin/env bash
# Builds the example, gives it the ErrorLog folder its error log writes into, puts its rows
# (seed.sql) into the local database and runs it under Mono.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build Example.vbproj -nologo -v q -clp:ErrorsOnly
mkdir -p bin/Debug/net48/ErrorLog
PGPASSWORD=sysatro psql -q -v ON_ERROR_STOP=1 -h 127.0.0.1 -U sysatro -d sysatro -f seed.sql
mono bin/Debug/net48/Example.exe
