#!/bin/sh
# Builds every part and runs all tests under Mono; installs Mono from Debian's packages if missing.
set -e
cd "$(dirname "$0")"
if ! command -v mono >/dev/null || [ ! -f /usr/lib/mono/4.5/Mono.Data.Sqlite.dll ]; then
  apt-get update && DEBIAN_FRONTEND=noninteractive apt-get install -y mono-complete libmono-sqlite4.0-cil python3-aiosmtpd
fi
dotnet build tests/Tests.vbproj
export MONO_IOMAP=all
mono "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" tests/bin/Debug/net48/Tests.dll -noshadow
