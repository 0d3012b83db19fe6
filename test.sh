#!/usr/bin/env bash
# Builds every project of the solution and runs all tests under Mono; the last line is "N passed, N failed".
set -u
cd "$(dirname "$0")"
export MONO_IOMAP=all
# The online update site's host name points at the stand-in on this machine.
grep -q "www.vendor-online.example" /etc/hosts || echo "127.0.0.1 www.vendor-online.example" >> /etc/hosts
RUNNER_DIR="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net472"
TESTS=(tests/UpgradeCheck.Tests tests/Zalnevel.Tests)

# The dialog tests need a display: a virtual one unless there is one already.
if [ -z "${DISPLAY:-}" ]; then
    display=97
    while [ -e "/tmp/.X$display-lock" ]; do display=$((display + 1)); done
    Xvfb ":$display" -screen 0 1024x768x24 >/dev/null 2>&1 &
    xvfb=$!
    trap 'kill $xvfb 2>/dev/null' EXIT
    export DISPLAY=":$display"
    sleep 1
fi

dotnet build Zalnevel.slnx -nologo -v q || { echo "0 passed, 1 failed"; exit 1; }

passed=0; failed=0; skipped=0
for t in "${TESTS[@]}"; do
    name=$(basename "$t")
    # The runner sits beside the tests, so the program folder the library reads is the test folder.
    cp "$RUNNER_DIR"/* "$t/bin/Debug/net48/"
    # A stand-in left running by a runner that died would hold this output open, so it is stopped too.
    out=$(cd "$t/bin/Debug/net48" && timeout 1200 mono xunit.console.exe "$name.dll" -noappdomain 2>&1; pkill -f "stubs/[A-Za-z]*/bin/Debug/net48/" || true)
    echo "$out"
    line=$(echo "$out" | grep -E "Total: [0-9]+" | tail -1)
    if [ -z "$line" ]; then failed=$((failed + 1)); continue; fi
    total=$(echo "$line" | sed -E 's/.*Total: ([0-9]+).*/\1/')
    errs=$(echo "$line" | sed -E 's/.*Errors: ([0-9]+).*/\1/')
    fail=$(echo "$line" | sed -E 's/.*Failed: ([0-9]+).*/\1/')
    skip=$(echo "$line" | sed -E 's/.*Skipped: ([0-9]+).*/\1/')
    passed=$((passed + total - fail - skip))
    failed=$((failed + fail + errs))
    skipped=$((skipped + skip))
done

summary="$passed passed, $failed failed"
[ "$skipped" -gt 0 ] && summary="$summary, $skipped skipped"
echo "$summary"
[ "$failed" -eq 0 ]
