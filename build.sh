#!/usr/bin/env bash
# Builds the service and the SQL Server stand-in.
set -eu
cd "$(dirname "$0")"
dotnet build src/DCSFTPService.vbproj
dotnet build stubs/SqlServerStandIn.vbproj
