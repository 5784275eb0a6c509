#!/usr/bin/env bash
# Builds every part and runs the tests under Mono and Xvfb; ends with the line "N passed, F failed".
cd "$(dirname "$0")/.." || exit 1
export MONO_IOMAP=all
dotnet build BMPTool.slnx -c Release -nologo -v q || exit 1
runner="$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
xvfb-run -a mono "$runner" tests/bin/Release/net48/Tests.dll -noshadow -parallel none -appdomains denied "$@" | tee /tmp/xunit-summary.txt
summary=$(grep -E 'Total: [0-9]+' /tmp/xunit-summary.txt | tail -n 1)
[ -n "$summary" ] || { echo "0 passed, 1 failed"; exit 1; }
total=$(sed -E 's/.*Total: ([0-9]+).*/\1/' <<<"$summary")
errors=$(sed -E 's/.*Errors: ([0-9]+).*/\1/' <<<"$summary")
failed=$(sed -E 's/.*Failed: ([0-9]+).*/\1/' <<<"$summary")
skipped=$(sed -E 's/.*Skipped: ([0-9]+).*/\1/' <<<"$summary")
echo "$((total - failed - errors - skipped)) passed, $((failed + errors)) failed"
[ "$((failed + errors))" -eq 0 ]
