#!/usr/bin/env bash
# Starts the stand-ins of this folder for a run of the launcher: builds the SIMMIX stand-in at
# versions 1.0.0.0 and 2.0.0.0 into the downloads of the web server stand-in, then starts the
# SQL Server stand-in on 127.0.0.1:14330 and the web server stand-in on port 18080 with a fresh
# data folder (default stubs/data) holding the schema and seed data. It prints "ready" and keeps running.
set -eu
here=$(cd "$(dirname "$0")" && pwd)
data=${1:-$here/data}
rm -rf "$data"
mkdir -p "$data"
dotnet build "$here/ServerStandIn/ServerStandIn.csproj" -v q -nologo >&2
for v in 1.0.0.0 2.0.0.0; do
  out="$data/build/$v"
  dotnet build "$here/SIMMIX/SIMMIX.csproj" -v q -nologo -p:Version=$v -o "$out" -p:BaseIntermediateOutputPath="$data/obj/$v/" >&2
  mkdir -p "$data/www/descargas/SIMMIX/$v"
  (cd "$out" && python3 -m zipfile -c "$data/www/descargas/SIMMIX/$v/SIMMIX.zip" SIMMIX.exe)
done
exec dotnet "$here/ServerStandIn/bin/Debug/net10.0/ServerStandIn.dll" --sql-port "${SQL_PORT:-14330}" --web-port "${WEB_PORT:-18080}" --data "$data" \
  --load "SIMMIX=$here/../001_SIMMIXHost/sql/schema.sql" --load "SIMMIX=$here/seed.sql" --load "4wm_2012=$here/seed-4wm_2012.sql"
