#!/usr/bin/env bash
# Builds every project of the solution (and the native stand-ins in stubs/), then runs all tests
# under Mono in a virtual X display. The last line is "N passed, N failed".
set -euo pipefail
cd "$(dirname "$0")"
dotnet build ScreenBuilder.sln -nologo -v q -clp:ErrorsOnly
runner="$(find "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48" -name xunit.console.exe | head -n 1)"
log="$(mktemp)"
set +e
MONO_IOMAP=all xvfb-run -a mono "$runner" bin/Tests.dll -noshadow -parallel none "$@" 2>&1 | tee "$log"
status=${PIPESTATUS[0]}
set -e
summary=$(grep -E "Total: [0-9]+" "$log" | tail -n 1 || true)
if [ -z "$summary" ]; then echo "0 passed, 1 failed"; exit 1; fi
num() { sed -E "s/.*$1: ([0-9]+).*/\1/" <<<"$summary"; }
total=$(num Total); failed=$(num Failed); errors=$(num Errors); skipped=$(num Skipped)
echo "$((total - failed - skipped)) passed, $((failed + errors)) failed"
exit "$status"
