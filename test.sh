#!/bin/bash
# The test command: builds everything, starts the program (start.sh) on ports of its own (those in
# tests/App.config) with the schema alone, since the tests load their own data, runs the tests
# under mono with xunit's console runner, stops what it started, and exits non-zero on a failure.
set -e
ROOT=$(cd "$(dirname "$0")" && pwd)
dotnet build "$ROOT/App.slnx" --nologo -v q -clp:ErrorsOnly
WEB=$(mktemp -d)
ln -s "$ROOT"/00*_part "$ROOT/bin" "$WEB/"
sed 's/127\.0\.0\.1,14330/127.0.0.1,14331/' "$ROOT/web.config" > "$WEB/web.config"
WEB_ROOT=$WEB HTTP_PORT=8090 DATA= "$ROOT/start.sh" > "$WEB/start.log" 2>&1 &
HOST=$!
trap 'kill $HOST; wait $HOST; rm -rf "$WEB"' EXIT
for i in $(seq 120); do
    curl -s -o /dev/null http://127.0.0.1:8090/001_part/src/BatteryStatusReport.aspx && break
    sleep 1
done
mono "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" "$ROOT/tests/bin/Tests.dll"
