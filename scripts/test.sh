#!/usr/bin/env bash
# Builds and starts everything (scripts/start.sh), runs the tests against it, then stops it.
set -euo pipefail
source "$(dirname "$0")/settings.sh"
"$ROOT/scripts/start.sh"
trap '"$ROOT/scripts/stop.sh"' EXIT
dotnet build "$ROOT/tests/LorveRix.Tests.vbproj" --nologo -v q
export SERVICE_URL MAIL_DIR SQL_LOG
mono "${NUGET_PACKAGES:-$HOME/.nuget/packages}/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" \
  "$ROOT/tests/bin/LorveRix.Tests.dll" -parallel none
