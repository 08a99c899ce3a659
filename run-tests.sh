#!/usr/bin/env bash
# Builds every part and runs all tests under Mono; windows open on a virtual X display (Xvfb).
set -u
cd "$(dirname "$0")"
dotnet build STLBConnector.slnx -nologo -v q || exit 1
runner="${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net472/xunit.console.exe"
export MONO_IOMAP=all
xvfb-run -a -s "-screen 0 1280x1024x24" mono "$runner" tests/*/bin/Debug/*Tests.dll -noshadow -parallel none | tee /tmp/stlb-tests.log
rc=${PIPESTATUS[0]}
awk -F'[:,]' '/Total:/ { t += $2; f += $4 + $6 } END { print "tests: " t - f " passed, " f " failed" }' /tmp/stlb-tests.log
exit $rc
