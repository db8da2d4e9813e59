#!/usr/bin/env bash
# Builds everything and runs the tests under Mono and Xvfb; installs Mono, Xvfb and xwininfo from Debian's packages when missing.
set -eo pipefail
cd "$(dirname "$0")"
if ! command -v mono >/dev/null || ! command -v xvfb-run >/dev/null || ! command -v xwininfo >/dev/null; then
  apt-get update -qq && DEBIAN_FRONTEND=noninteractive apt-get install -y -qq mono-complete xvfb sqlite3 x11-utils >/dev/null
fi
dotnet build ZenriDex.slnx -nologo -v q
export MONO_IOMAP=all
passed=0; failed=0; status=0
host_runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net452/xunit.console.exe"
# The blocker's tests run themselves (its constructor reads the command line); the host's through the console runner.
for run in "001_ZenriDex/ZenriDexTests/bin/Debug/net48|mono ZenriDexTests.exe" \
           "002_CTMsgHostFirefox/CTMsgHostFirefoxTests/bin/Debug/net48|mono $host_runner CTMsgHostFirefoxTests.dll"; do
  out=$(cd "${run%%|*}" && xvfb-run -a ${run#*|} 2>&1) || status=1
  echo "$out"
  summary=$(grep -E 'Total: [0-9]+' <<<"$out" | tail -1)
  total=$(sed -E 's/.*Total: ([0-9]+).*/\1/' <<<"$summary"); bad=$(sed -E 's/.*Failed: ([0-9]+).*/\1/' <<<"$summary"); errors=$(sed -E 's/.*Errors: ([0-9]+).*/\1/' <<<"$summary")
  skipped=$(sed -E 's/.*Skipped: ([0-9]+).*/\1/' <<<"$summary")
  [ -n "$summary" ] || { total=0; bad=1; errors=0; skipped=0; status=1; }
  passed=$((passed + total - bad - skipped)); failed=$((failed + bad + errors))
done
echo "$passed passed, $failed failed"
exit $status
