#!/bin/bash
# Builds every part, stubs/ and tests/, starts the loopback servers and stand-ins that the
# tests need (one script each in tests/servers/), runs every test, then stops the servers.
set -e
cd "$(dirname "$0")/.."
export MONO_IOMAP=all
export TEST_RUN_DIR=$(mktemp -d /tmp/lansara-test.XXXXXX)
PIDS=""
trap 'kill $PIDS 2>/dev/null; true' EXIT
dotnet build LANSARA.slnx
for f in tests/servers/*.sh; do . "$f"; done
dotnet test LANSARA.slnx --no-build
