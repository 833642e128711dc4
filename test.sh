#!/usr/bin/env bash
# Installs what a fresh machine lacks, builds everything and runs all the tests.
set -euo pipefail
cd "$(dirname "$0")"

missing=""
for package in mono-devel libgdiplus xvfb xauth shared-mime-info adwaita-icon-theme xdotool gcc make; do
  dpkg -s "$package" >/dev/null 2>&1 || missing="$missing $package"
done
if [ -n "$missing" ]; then
  apt-get update && apt-get install -y $missing
fi

make -s -C stubs
packages=$(dotnet nuget locals global-packages -l | sed 's/^global-packages: //')
runner="$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe"

tests="001_ICon/tests/icon 002_PowerBiosServer/tests 001_ICon/tests/ICon"
assemblies=""
for project in $tests; do
  dotnet build -c Release "$project" -v q -nologo
  assemblies="$assemblies $(ls "$project"/bin/Release/net48/*.Tests.dll)"
done
# One runner, one Xvfb for the panel's tests; the tests share process-wide settings, so one at a time.
xvfb-run -a mono "$runner" $assemblies -noshadow -parallel none
