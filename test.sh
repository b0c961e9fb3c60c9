#!/usr/bin/env bash
# Builds every part, stub, test and example, then runs every test (under Xvfb, through Mono).
set -e
cd "$(dirname "$0")"
make -s -C stubs/coredll
export LD_LIBRARY_PATH="$PWD/stubs/coredll${LD_LIBRARY_PATH:+:$LD_LIBRARY_PATH}"
# Mono's machine registry (the trial's records) for this run; the detected-devices key goes to
# the user's registry below ~/.mono.
export MONO_REGISTRY_PATH="${MONO_REGISTRY_PATH:-$(mktemp -d)}"
dotnet build FenbeRex.sln
xvfb-run -a dotnet test FenbeRex.sln --no-build
