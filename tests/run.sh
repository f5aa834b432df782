#!/usr/bin/env bash
# Builds the program and its tests, starts the program as start.sh starts it (on a new database),
# runs the xunit tests under Mono and ends with the line "N passed, N failed".
set -uo pipefail
cd "$(dirname "$0")/.."
export MONO_IOMAP=all LANG=en_US.ISO-8859-1 LC_ALL=en_US.ISO-8859-1
export DATA_DIR=${DATA_DIR:-$(mktemp -d)}
export HTTP_PORT=${HTTP_PORT:-8080}
export HTTPS_PORT=${HTTPS_PORT:-$((HTTP_PORT + 10000))}
export LDAP_PORT=${LDAP_PORT:-3890}
dotnet build tests -v q -nologo || exit 1
bash start.sh >"$DATA_DIR/start.log" 2>&1 &
start_pid=$!
for _ in $(seq 300); do
    curl -s -o /dev/null "http://127.0.0.1:$HTTP_PORT/" && break
    kill -0 $start_pid 2>/dev/null || { cat "$DATA_DIR/start.log"; exit 1; }
    sleep 1
done
export PASSWORDSTATE_URL="http://127.0.0.1:$HTTP_PORT/" PASSWORDSTATE_HTTPS_URL="https://127.0.0.1:$HTTPS_PORT/"
runner=~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
mono "$runner" tests/bin/PasswordstateAPI.Tests.dll -noshadow -parallel none -xml "$DATA_DIR/results.xml"
kill $start_pid; wait $start_pid 2>/dev/null
python3 - "$DATA_DIR/results.xml" <<'PY'
import sys, xml.etree.ElementTree as ET
a = ET.parse(sys.argv[1]).getroot().find("assembly")
passed, failed = int(a.get("passed")), int(a.get("failed")) + int(a.get("errors", 0))
print(f"{passed} passed, {failed} failed")
sys.exit(1 if failed or not passed else 0)
PY
