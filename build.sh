#!/usr/bin/env bash
# Builds every part and runs every test under Mono (Windows Forms under Xvfb).
# Last line: "N passed, N failed". Exits non-zero on a build error or a failed test.
set -u
cd "$(dirname "$0")"
export MONO_IOMAP=all
for mk in stubs/*/Makefile; do
    [ -e "$mk" ] && { make -s -C "$(dirname "$mk")" || exit 1; }
done
dotnet build CALNORA.sln -nologo -v q || exit 1
xunit=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
passed=0 failed=0
for dll in */tests/bin/Debug/*.Tests.dll; do
    out=$(xvfb-run -a timeout 600 mono "$xunit" "$dll" -noappdomain -parallel none 2>&1)
    echo "$out"
    line=$(echo "$out" | grep -o 'Total: [0-9]*, Errors: [0-9]*, Failed: [0-9]*' | tail -1)
    [ -n "$line" ] || { echo "no test summary from $dll"; failed=$((failed + 1)); continue; }
    read -r total errors fails <<<"$(echo "$line" | grep -o '[0-9]*' | tr '\n' ' ')"
    passed=$((passed + total - fails)); failed=$((failed + fails + errors))
done
echo "$passed passed, $failed failed"
[ "$failed" -eq 0 ]
