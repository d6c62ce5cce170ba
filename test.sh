#!/usr/bin/env bash
# Installs what is missing (Mono from Debian's packages), builds App.dll and runs the tests.
set -eo pipefail
cd "$(dirname "$0")"
if ! command -v mono >/dev/null; then
  apt-get update -qq
  DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mono-devel >/dev/null
fi
dotnet build src/App.vbproj -nologo -v q
dotnet test tests/Tests.vbproj -nologo 2>&1 | tee /tmp/backend-test.log
sed -n -E 's/.*Failed: +([0-9]+), Passed: +([0-9]+),.*/\2 passed, \1 failed/p' /tmp/backend-test.log | tail -1
