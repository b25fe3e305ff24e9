#!/bin/bash
# Builds both parts and runs all tests (MailPost's, then RainbowCart's against shops that the
# tests start themselves). Extra arguments go to the xunit console runner, e.g. -class NAME.
set -e
ROOT=$(cd "$(dirname "$0")" && pwd)
"$ROOT/setup.sh"
XUNIT=~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
for p in MailPost/tests/MailPost.Tests RainbowCart/tests/RainbowCart.Tests; do
  dotnet build "$ROOT/$p.vbproj" -nologo -v q
done
status=0
log=$(mktemp)
for p in MailPost/tests/bin/Debug/net48/MailPost.Tests.dll RainbowCart/tests/bin/Debug/net48/RainbowCart.Tests.dll; do
  mono "$XUNIT" "$ROOT/$p" -parallel none -noshadow "$@" | tee -a "$log" || status=1
  [ "${PIPESTATUS[0]}" = 0 ] || status=1
done
awk '/Total: [0-9]+, Errors/ { gsub(",", ""); t += $3; f += $5 + $7 } END { print t - f " passed, " f " failed" }' "$log"
rm -f "$log"
exit $status
