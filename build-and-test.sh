#!/usr/bin/env bash
# Builds the solution and runs the tests under Mono; installs Mono from Debian when it is missing.
set -eo pipefail
cd "$(dirname "$0")"
if [ ! -d /usr/lib/mono/4.5/Facades ] || ! command -v mono >/dev/null; then
  SUDO=$(command -v sudo || true)
  $SUDO apt-get update -q
  DEBIAN_FRONTEND=noninteractive $SUDO apt-get install -y -q mono-devel
fi
dotnet build NtfsPermissionsReporter.sln
MONO_IOMAP=all mono "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" \
  tests/bin/Debug/net48/NtfsPermissionsReporter.Tests.dll
