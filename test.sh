#!/usr/bin/env bash
# Installs what is missing (Mono from Debian's packages), starts the site (start.sh builds App.dll and serves
# it), runs the tests and stops the site again when it was not running before.
set -eo pipefail
cd "$(dirname "$0")"
if ! command -v mono >/dev/null; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mono-devel >/dev/null
fi
curl -s -o /dev/null http://127.0.0.1:8080/ || trap 'bash stop.sh' EXIT
bash start.sh
dotnet test tests/Tests.vbproj -nologo 2>&1 | tee /tmp/backend-test.log
sed -n -E 's/.*Failed: +([0-9]+), Passed: +([0-9]+),.*/\2 passed, \1 failed/p' /tmp/backend-test.log | tail -1
