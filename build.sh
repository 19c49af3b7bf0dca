#!/usr/bin/env bash
# Builds both parts, the stand-ins and the tests, then runs every test under Mono (and Xvfb, for
# the windows). Ends with a line "N passed, N failed"; exits non-zero when anything fails.
set -u
cd "$(dirname "$0")"
runner=~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48
for project in stubs/*/*.vbproj 002_MivaNix/src/MivaNix.vbproj 002_MivaNix/example/*.vbproj \
               001_lwswitch/src/lwswitch.vbproj 002_MivaNix/tests/*.vbproj 001_lwswitch/tests/*.vbproj; do
    [ -f "$project" ] || continue
    dotnet build "$project" -nologo -v q -clp:ErrorsOnly || { echo "build failed: $project"; echo "0 passed, 1 failed"; exit 1; }
done
passed=0; failed=0
for tests in 002_MivaNix/tests 001_lwswitch/tests; do
    name=$(basename "$tests"/*.vbproj .vbproj)
    out="$tests/bin/Debug/net48"
    [ -f "$out/$name.dll" ] || continue
    # Beside the test assembly, the runner makes Application.StartupPath that folder.
    cp "$runner"/* "$out"/
    timeout 1500 xvfb-run -a mono "$out/xunit.console.exe" "$out/$name.dll" -parallel none -noshadow | tee "$out/xunit.txt"
    summary=$(grep -E "^ +$name +Total:" "$out/xunit.txt")
    if [ -z "$summary" ]; then failed=$((failed + 1)); continue; fi
    total=$(sed -E 's/.*Total: ([0-9]+).*/\1/' <<<"$summary")
    bad=$(sed -E 's/.*Errors: ([0-9]+), Failed: ([0-9]+).*/\1 + \2/' <<<"$summary")
    skipped=$(sed -E 's/.*Skipped: ([0-9]+).*/\1/' <<<"$summary")
    failed=$((failed + bad)); passed=$((passed + total - bad - skipped))
done
echo "$passed passed, $failed failed"
[ "$failed" -eq 0 ] && [ "$passed" -gt 0 ]
