#!/usr/bin/env bash
# Builds the service.
set -eu
cd "$(dirname "$0")"
dotnet build src/DCSFTPService.vbproj
