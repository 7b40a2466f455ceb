#!/bin/sh
# Builds every part and runs all tests.
set -e
cd "$(dirname "$0")"
dotnet build Meter.slnx
dotnet test --no-build tests/Wrap.Tests
dotnet test --no-build tests/Multimeter.Tests
sh tests/KEMultimeter.Tests/run.sh
