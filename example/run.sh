#!/usr/bin/env bash
# Builds the example and the SQL Server stand-in, starts the stand-in on a free port of 127.0.0.1 with the
# admin and report logins of Config.vb's fixed connection strings, runs the example against it, and stops
# the stand-in afterwards.
set -euo pipefail
cd "$(dirname "$0")"
dotnet build Example.vbproj -nologo -v q
dotnet build ../stubs/SqlServer/SqlServer.vbproj -nologo -v q
data=$(mktemp -d)
mono ../stubs/SqlServer/bin/Debug/net48/SqlServer.exe 0 "$data" \
  YOUR_ADMIN_DB_USER:YOUR_DEFAULT_DB_PASSWORD YOUR_REPORT_DB_USER:YOUR_REPORT_DB_PASSWORD > "$data/server.out" &
server=$!
trap 'set +e; kill $server 2>/dev/null; wait $server 2>/dev/null; rm -rf "$data"' EXIT
until grep -q listening "$data/server.out"; do
  kill -0 $server
  sleep 0.2
done
mono bin/Debug/net48/Example.exe "$(sed 's/.*,//' "$data/server.out")"
