#!/bin/bash
# Builds the whole suite and runs every test under Mono (WinForms tests need a display: Xvfb).
# Tests that need the web host start it (webhost.sh, port $PEACH_PORT); it is stopped at the end.
cd "$(dirname "$0")/.."
dotnet build Suite.sln -nologo -v:q -clp:NoSummary || exit 1
runner=$(ls ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe)
out=$(mktemp)
# The desktop programs run in the store's locale (en-AU), as README's start commands start them.
# Mono can hang in its timer thread after the runner has finished: a run that printed its totals is taken as ended,
# and one that hung or crashed before its totals is run once more.
for try in 1 2; do
  LANG=en_AU.UTF-8 timeout -k 10 900 xvfb-run -a mono "$runner" tests/Tests/bin/Debug/Tests.dll -noshadow -parallel none "$@" > "$out" 2>&1
  rc=$?
  ! grep -qE "Total: [0-9]+" "$out" || break
done
grep -qE "Total: [0-9]+" "$out" || rc=1
if [ $rc -ge 124 ] && grep -qE "Total: [0-9]+, Errors: 0, Failed: 0" "$out"; then rc=0; fi
cat "$out"
bash webhost.sh stop > /dev/null 2>&1
line=$(grep -E "Total: [0-9]+" "$out" | tail -1)
total=$(sed -E 's/.*Total: ([0-9]+).*/\1/' <<<"$line"); failed=$(sed -E 's/.*Failed: ([0-9]+).*/\1/' <<<"$line")
errors=$(sed -E 's/.*Errors: ([0-9]+).*/\1/' <<<"$line"); skipped=$(sed -E 's/.*Skipped: ([0-9]+).*/\1/' <<<"$line")
echo "$((total - failed - skipped - errors)) passed, $((failed + errors)) failed"
exit $rc
