#!/usr/bin/env bash
# Builds and starts the SQL Server stand-in once, on 127.0.0.1:14330 (the port of DBConn in
# src/App.config), with its databases in stubs/SqlServer/data. "serve.sh stop" stops it.
set -e
cd "$(dirname "$0")"
up() { (exec 3<>/dev/tcp/127.0.0.1/14330) 2>/dev/null; }
if [ "${1:-}" = stop ]; then
  if [ -f server.pid ]; then kill "$(cat server.pid)"; rm server.pid; fi
  exit 0
fi
up && exit 0
dotnet build -nologo -v q .
nohup dotnet bin/Debug/net10.0/SqlServer.dll 14330 data ../../src/Database/schema.sql > server.log 2>&1 &
echo $! > server.pid
for i in $(seq 150); do up && exit 0; sleep 0.2; done
cat server.log
exit 1
