#!/usr/bin/env bash
# Builds the solution (the three projects, the example and the tests) and runs the xunit tests under Mono.
# Needs the database of Cylaza.Sysatro.CAS.SqlDataLayer/sql/setup-db.sh.
set -euo pipefail
cd "$(dirname "$0")/.."
dotnet build CylazaSysatroCAS.sln -nologo -v q -clp:ErrorsOnly
runner=$(find "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net472" -name xunit.console.exe | head -1)
mono "$runner" tests/bin/Debug/net48/CylazaSysatroCAS.Tests.dll -noshadow "$@"
