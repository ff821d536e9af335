#!/usr/bin/env bash
# Builds everything and runs every test (C# on .NET 10, Visual Basic net48 under Mono).
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
# Azurite (the cloud-upload test starts it), where .ci/run installs it.
export PATH="${AZURITE_DIR:-/opt/azurite}/node_modules/.bin:$PATH"
dotnet build Cyreren.sln
# The Visual Basic tests open WinForms screens, which Mono draws on an X display.
xvfb-run -a dotnet test Cyreren.sln --no-build
