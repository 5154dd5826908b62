#!/usr/bin/env bash
# Builds everything and runs all tests under Mono (in Xvfb: the jobs open dialogs).
set -eo pipefail
cd "$(dirname "$0")"
dotnet build tests/TalriVan.Tests.vbproj -nologo -v q
runner="$HOME/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
set +e
xvfb-run -a mono --debug "$runner" tests/bin/Debug/net48/TalriVan.Tests.dll -noappdomain -parallel none "$@" | tee /tmp/talrivan-tests.log
rc=${PIPESTATUS[0]}
set -e
summary=$(grep -E "Total: [0-9]+, Errors: [0-9]+, Failed: [0-9]+" /tmp/talrivan-tests.log | tail -1)
if [ -n "$summary" ]; then
  total=$(sed -E 's/.*Total: ([0-9]+).*/\1/' <<<"$summary"); failed=$(sed -E 's/.*Failed: ([0-9]+).*/\1/' <<<"$summary")
  errors=$(sed -E 's/.*Errors: ([0-9]+).*/\1/' <<<"$summary"); skipped=$(sed -E 's/.*Skipped: ([0-9]+).*/\1/' <<<"$summary")
  echo "$((total - failed - skipped)) passed, $((failed + errors)) failed, $skipped skipped"
fi
exit $rc
