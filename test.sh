#!/usr/bin/env bash
# Installs what a fresh machine lacks, builds everything and runs all the tests.
set -euo pipefail
cd "$(dirname "$0")"

missing=""
for package in mono-devel libgdiplus xvfb xauth shared-mime-info adwaita-icon-theme gcc make; do
  dpkg -s "$package" >/dev/null 2>&1 || missing="$missing $package"
done
if [ -n "$missing" ]; then
  apt-get update && apt-get install -y $missing
fi

make -s -C stubs
packages=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
runner="$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"

# The panel's tests need a display: every run gets its own Xvfb.
status=0
for tests in 001_ICon/tests/icon 002_PowerBiosServer/tests 001_ICon/tests/ICon; do
  dotnet build -c Release "$tests" -v q -nologo
  xvfb-run -a mono "$runner" "$tests"/bin/Release/net48/*.Tests.dll -noshadow || status=1
done
exit $status
