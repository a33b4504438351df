#!/bin/bash
# Builds every project of SimpleSuite.sln into out/, then runs every test assembly under Mono and Xvfb.
# Ends with one line: "N passed, N failed". Exits non-zero when the build or any test fails.
set -u
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build SimpleSuite.sln -nologo -v:minimal || { echo "0 passed, 1 failed"; exit 1; }

RUNNER="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
passed=0; failed=0
for dll in out/tests/*/*.Tests.dll; do
    [ -e "$dll" ] || continue
    log=$(mktemp)
    (cd "$(dirname "$dll")" && timeout 1200 xvfb-run -a mono "$RUNNER" "$(basename "$dll")" -noshadow -parallel none) 2>&1 | tee "$log"
    line=$(grep -E "Total: [0-9]+" "$log" | tail -1)
    if [ -z "$line" ]; then failed=$((failed+1)); rm -f "$log"; continue; fi
    total=$(sed -E 's/.*Total: ([0-9]+).*/\1/' <<<"$line")
    errs=$(sed -E 's/.*Errors: ([0-9]+).*/\1/' <<<"$line")
    fail=$(sed -E 's/.*Failed: ([0-9]+).*/\1/' <<<"$line")
    skip=$(sed -E 's/.*Skipped: ([0-9]+).*/\1/' <<<"$line")
    passed=$((passed + total - fail - skip))
    failed=$((failed + fail + errs))
    rm -f "$log"
done
echo "$passed passed, $failed failed"
[ "$failed" -eq 0 ]
