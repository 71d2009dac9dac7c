#!/usr/bin/env bash
# Builds everything and runs every test: under Xvfb and Mono, against a fresh database appcore_test,
# with the server stand-in in the tests' own process.
set -eu
here=$(cd "$(dirname "$0")" && pwd)
cd "$here"
export MONO_IOMAP=all
# The bank's regional settings: dates day/month/year, "." before decimals.
export LANG=en_GB.UTF-8
dotnet build AppCore.sln -nologo -v q
bash db/up.sh --fresh appcore_test
mkdir -p .data
packages=$(dotnet nuget locals global-packages --list | sed 's/^[^:]*: *//')
runner=$packages/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe
set +e
timeout 1500 xvfb-run -a -s "-screen 0 1280x1024x24" mono "$runner" tests/AppCore.Tests/bin/Debug/net48/AppCore.Tests.dll -parallel none -noshadow | tee .data/tests.log
rc=${PIPESTATUS[0]}
set -e
awk '/Total: [0-9]+/ { gsub(/,/, ""); for (i = 1; i <= NF; i++) { if ($i == "Total:") t = $(i+1); if ($i == "Failed:") f = $(i+1); if ($i == "Errors:") e = $(i+1) } }
  END { if (t != "") print t - f - e " passed, " f + e " failed" }' .data/tests.log
exit $rc
