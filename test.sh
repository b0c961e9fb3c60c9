#!/usr/bin/env bash
# Builds every part, stub, test and example, then runs every test (under Xvfb, through Mono).
set -e
cd "$(dirname "$0")"
dotnet build FenbeRex.sln
xvfb-run -a dotnet test FenbeRex.sln --no-build
