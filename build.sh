#!/usr/bin/env bash
# Installs what is missing, builds src/, stubs/ and tests/, and runs every test under Xvfb.
set -euo pipefail
cd "$(dirname "$0")"
need=0
command -v mono >/dev/null || need=1
command -v xvfb-run >/dev/null || need=1
[ -e /usr/lib/mono/4.5/System.Windows.Forms.dll ] || need=1
ldconfig -p | grep -q libgdiplus || need=1
if [ "$need" = 1 ]; then
  apt-get update
  DEBIAN_FRONTEND=noninteractive apt-get install -y mono-devel libmono-system-windows-forms4.0-cil libgdiplus xvfb
fi
dotnet build CraterHelper.slnx -c Release
RUNNER="$(find "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48" -name xunit.console.exe | head -1)"
MONO_IOMAP=all xvfb-run -a mono "$RUNNER" tests/bin/Release/net48/CraterHelper.Tests.dll "$@"
