#!/bin/sh
# Builds, then runs the tests as root under Xvfb in a network namespace with only loopback, so that
# no ping or connection that the form makes leaves the machine.
set -e
cd "$(dirname "$0")/.."
dotnet build tests
runner="$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //; s:/*$::')/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"
# -noappdomain: a capture thread that never ends keeps the run from finishing, and timeout fails it.
unshare -n sh -c "ip link set lo up && timeout 120 xvfb-run -a mono '$runner' tests/bin/Debug/net48/AirScanIpConfig.Tests.dll -noappdomain" || {
    rc=$?
    [ $rc -ne 124 ] || echo "The test run did not finish: a capture thread did not end."
    exit $rc
}
