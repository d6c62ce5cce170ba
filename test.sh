#!/usr/bin/env bash
# Starts the site (start.sh installs what is missing, Mono among it, builds App.dll and serves it), runs the
# tests and stops the site again when it was not running before.
set -eo pipefail
cd "$(dirname "$0")"
curl -s -o /dev/null http://127.0.0.1:8080/ || trap 'bash stop.sh' EXIT
bash start.sh
dotnet test tests/Tests.vbproj -nologo 2>&1 | tee /tmp/backend-test.log
sed -n -E 's/.*Failed: +([0-9]+), Passed: +([0-9]+),.*/\2 passed, \1 failed/p' /tmp/backend-test.log | tail -1
