#!/bin/bash
# Builds both parts and runs all tests (MailPost's, then RainbowCart's against shops that the
# tests start themselves). Extra arguments go to the xunit console runner, e.g. -class NAME.
set -e
ROOT=$(cd "$(dirname "$0")" && pwd)
"$ROOT/setup.sh"
XUNIT=~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
for p in 001_MailPost/tests/MailPost.Tests 002_RainbowCart/tests/RainbowCart.Tests; do
  dotnet build "$ROOT/$p.vbproj" -nologo -v q
done
status=0
for p in 001_MailPost/tests/bin/Debug/net48/MailPost.Tests.dll 002_RainbowCart/tests/bin/Debug/net48/RainbowCart.Tests.dll; do
  mono "$XUNIT" "$ROOT/$p" -parallel none -noshadow "$@" || status=1
done
exit $status
