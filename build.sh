#!/usr/bin/env bash
# Builds every project of All.slnx and runs every test project (net48 ones under mono, windows under Xvfb).
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build All.slnx -nologo -v q -clp:NoSummary
xvfb-run -a dotnet test All.slnx --no-build -nologo
