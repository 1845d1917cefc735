#!/bin/bash
# Builds everything, starts the SQL Server stand-in on a fresh database, runs the tests and stops it.
set -e
cd "$(dirname "$0")/.."
dotnet build stubs/SqlServer
database="$(mktemp -d)/nls.db"
dotnet stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll 1433 "$database" &
server=$!
trap 'kill $server' EXIT
until (exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null; do sleep 0.5; done
dotnet test tests "$@"
