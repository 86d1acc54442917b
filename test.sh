#!/usr/bin/env bash
# Builds everything and runs every test project (net48 tests run under Mono).
set -uo pipefail
cd "$(dirname "$0")"
dotnet build GalteLio.sln -nologo -v q || exit 1
RC=0
for p in tests/*/*.*proj; do
  dotnet test "$p" --no-build -nologo --logger "trx" --results-directory run/test-results/"$(basename "$p")" || RC=1
done
exit $RC
