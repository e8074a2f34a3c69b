#!/usr/bin/env bash
# Builds everything and runs every test under Mono and Xvfb (see README.md). Each test assembly
# runs in its own runner process: SMGRClient and the protocol's factories are process-wide.
set -uo pipefail
cd "$(dirname "$0")"
dotnet build BackEnd.sln -nologo -clp:ErrorsOnly || exit 1
packages=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
runner="$packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe"
export MONO_IOMAP=all
status=0 passed=0 failed=0
for tests in 001_SYDAZASMGR/tests/bin/Debug/net48/SYDAZASMGR.Tests.dll \
             002_TcpIpComLogic/tests/bin/Debug/net48/TcpIpComLogic.Tests.dll \
             003_TCPIPCommUI/tests/bin/Debug/net48/TCPIPCommUI.Tests.dll; do
  # A window that deadlocks never returns: the timeout makes it a failure.
  out=$(timeout 300 xvfb-run -a mono "$runner" "$tests" -noappdomain 2>&1) || status=1
  echo "$out"
  read -r total errors bad skipped < <(echo "$out" | sed -n 's/.*Total: \([0-9]*\), Errors: \([0-9]*\), Failed: \([0-9]*\), Skipped: \([0-9]*\).*/\1 \2 \3 \4/p' | tail -1)
  [ -n "${total:-}" ] || { echo "no summary from $tests"; status=1; failed=$((failed + 1)); continue; }
  passed=$((passed + total - errors - bad - skipped)); failed=$((failed + errors + bad))
done
echo "$passed passed, $failed failed"
exit $status
