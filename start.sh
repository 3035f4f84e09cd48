#!/usr/bin/env bash
# Builds and starts eSFADocUploader under Mono, with the SQL Server stand-in and the folder it
# watches (DirToWatch of src/App.config); Xvfb gives it a display where none is set.
set -e
cd "$(dirname "$0")"
bash stubs/SqlServer/serve.sh
dotnet build -nologo -v q src
mkdir -p "/tmp/invoice files"
cd src/bin/Debug/net48
if [ -n "${DISPLAY:-}" ]; then exec mono eSFADocUploader.exe; fi
exec xvfb-run -a mono eSFADocUploader.exe
