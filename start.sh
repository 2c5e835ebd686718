#!/usr/bin/env bash
# Starts the service here, in the run folder (default run/): the SQL Server stand-in on its data
# (a copy of stubs/OBSDB.xml, kept from run to run), Debian's FTP server on port 21 serving ftp/,
# and the service under mono-service with the settings of src/registry. Ctrl-C or SIGTERM stops
# all three, the service through its OnStop.
set -eu
root=$(cd "$(dirname "$0")" && pwd)
run=$(mkdir -p "${1:-$root/run}" && cd "${1:-$root/run}" && pwd)
cd "$run"
# The settings' folders are relative to the run folder: Mono maps backslashes in absolute paths only.
rm -rf registry && cp -r "$root/src/registry" registry
sed -i -E 's#(type="string">)([^/<][^<]*\\)<#\1'"$run"'/\2<#' registry/LocalMachine/software/lordabex/aws/config/values.xml
[ -f OBSDB.xml ] || cp "$root/stubs/OBSDB.xml" OBSDB.xml
mkdir -p ftp
mono "$root/stubs/bin/Debug/net48/SqlServerStandIn.exe" 1433 OBSDB.xml &
sql=$!
/usr/bin/python3 -m pyftpdlib -p 21 -w -d ftp -u dcs -P dcs-ftp 2>ftp.log &
ftp=$!
rm -f service.lock
MONO_IOMAP=all MONO_REGISTRY_PATH="$run/registry" xvfb-run -a mono-service --no-daemon -l:service.lock "$root/src/bin/Debug/net48/DCS_FTP_Service.exe" &
service=$!
set +e
trap 'kill -TERM $(cat service.lock)' INT TERM
wait $service
wait $service
kill $sql $ftp
