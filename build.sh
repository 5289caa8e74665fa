#!/usr/bin/env bash
# Installs what is missing, builds everything and runs all tests (under Xvfb, with the stand-ins up).
set -e
cd "$(dirname "$0")"
source stubs/setup.sh
dotnet build ClientApp.slnx
xvfb-run -a -s "-screen 0 1280x1024x24" dotnet test ClientApp.slnx --no-build
