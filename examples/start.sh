#!/usr/bin/env bash
# Starts the example as the PMS program would: makes examples/pms.db from src/schema.sql and
# examples/pms.sql, starts the stand-in API server (stubs/GstApiServer) on 127.0.0.1:8642 with
# examples/gst-api-seed.json, and opens the screen named on the command line:
#   login | eway | check <bills> <from dd/MM/yyyy> <to dd/MM/yyyy> [Sale|Credit Note|Debit Note] | delete <bill no> | main
set -e
cd "$(dirname "$0")"
dotnet build PmsHost/PmsHost.vbproj -nologo -v q >/dev/null
dotnet build ../stubs/GstApiServer/GstApiServer.vbproj -nologo -v q >/dev/null
rm -f pms.db && sqlite3 pms.db < ../src/schema.sql && sqlite3 pms.db < pms.sql
mono ../stubs/GstApiServer/bin/Debug/net48/GstApiServer.exe 8642 gst-api-seed.json & server=$!
trap 'kill $server' EXIT
sleep 1
LANG=en_IN.UTF-8 MONO_IOMAP=all mono PmsHost/bin/Debug/net48/PmsHost.exe "$@"
