#!/usr/bin/env bash
# Builds the program and its tests and runs the tests under Mono, against the SQL Server
# stand-in (started if it isn't running), with Xvfb where no display is set.
set -eo pipefail
cd "$(dirname "$0")"
bash stubs/SqlServer/serve.sh
dotnet build -nologo -v q tests
cd tests/bin/Debug/net48
display=(xvfb-run -a)
[ -n "${DISPLAY:-}" ] && display=()
"${display[@]}" mono xunit.console.exe eSFADocUploader.Tests.dll -noappdomain |
  awk '{ print } /Total: / { gsub(",", ""); print $3 - $5 - $7 - $9 " passed, " $5 + $7 " failed" }'
