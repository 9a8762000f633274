#!/usr/bin/env bash
# Builds everything and runs every test: starts the stand-ins and the site (scripts/start.sh),
# runs the tests against them, then stops them.
set -euo pipefail
root=$(cd "$(dirname "$0")/.." && pwd)
web=$root/src/App
bash "$root/scripts/install.sh"
mkdir -p "$root/.run"

# Application_Start archives a log file of 8 MB or more; leave one for it.
rm -f "$web/VehicleCheck.log" "$web"/Archived_*VehicleCheck.log
truncate -s 8M "$web/VehicleCheck.log"

bash "$root/scripts/start.sh" > "$root/.run/start.log" 2>&1 &
stack=$!
trap 'kill $stack 2>/dev/null; wait $stack 2>/dev/null || true' EXIT

ready() { curl -sf -o /dev/null -m 60 "$1"; }
for _ in $(seq 1 120); do
  if (exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null && ready http://127.0.0.1:8081/HHQueryWS.asmx?wsdl \
      && ready http://127.0.0.1:8080/VehicleCheck.asmx?wsdl; then
    break
  fi
  kill -0 $stack 2>/dev/null || { cat "$root/.run/start.log"; exit 1; }
  sleep 2
done

dotnet test "$root/tests/Tests.vbproj" -nologo
