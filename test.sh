#!/usr/bin/env bash
# Builds the solution and runs every test assembly under Mono, with an Xvfb display for the
# Windows Forms tests when none is set. Ends with a "N passed, N failed" line.
set -uo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all

dotnet build AlvaDor.slnx -nologo -clp:ErrorsOnly || exit 1
packages=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
runner="$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"

cleanup() { for p in "${started[@]:-}"; do [ -n "$p" ] && kill "$p" 2>/dev/null; done; }
started=()
trap cleanup EXIT
if [ -z "${DISPLAY:-}" ]; then
    display=97
    while [ -e "/tmp/.X$display-lock" ]; do display=$((display + 1)); done
    Xvfb ":$display" -screen 0 1024x768x24 >/dev/null 2>&1 &
    started+=($!)
    export DISPLAY=":$display"
    sleep 1
fi

# The stand-in server of the site services, for the schema client's tests.
port=${SCHEMA_SERVER_PORT:-8731}
export SCHEMA_SERVER_URL="http://127.0.0.1:$port"
(cd stubs/SchemaServer/bin/Debug/net48 && exec mono SchemaServer.exe "$port") &
started+=($!)
for i in $(seq 50); do curl -s -o /dev/null "$SCHEMA_SERVER_URL/" && break; sleep 0.2; done

passed=0; failed=0
for dll in 001_AlvaDorLandaVia/tests/bin/Debug/net48/AlvaDorLandaVia.Tests.dll \
           002_AlvaDorSchemaClient/tests/bin/Debug/net48/AlvaDorSchemaClient.Tests.dll \
           003_AlvaDorSchemaWinControls/tests/bin/Debug/net48/AlvaDorSchemaWinControls.Tests.dll; do
    log=$(mktemp)
    (cd "$(dirname "$dll")" && mono "$runner" "$(basename "$dll")" -noshadow) 2>&1 | tee "$log"
    summary=$(grep -E "Total: [0-9]+" "$log" | tail -1)
    if [ -z "$summary" ]; then failed=$((failed + 1)); continue; fi
    total=$(sed -E 's/.*Total: ([0-9]+).*/\1/' <<<"$summary")
    bad=$(sed -E 's/.*Errors: ([0-9]+), Failed: ([0-9]+).*/\1+\2/' <<<"$summary")
    skipped=$(sed -E 's/.*Skipped: ([0-9]+).*/\1/' <<<"$summary")
    failed=$((failed + bad)); passed=$((passed + total - bad - skipped))
done
echo "tests: $passed passed, $failed failed"
[ "$failed" -eq 0 ] && [ "$passed" -gt 0 ]
