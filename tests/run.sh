#!/bin/bash
# The test command: builds, starts the site (site/start.sh) in its own process group, runs the
# tests against it and in-process, and stops the site.
set -e
cd "$(dirname "$0")/.."
dotnet build tests/CylaTiaWebIIS.Tests -v q -nologo -clp:ErrorsOnly
export MONO_IOMAP=all LD_LIBRARY_PATH=$PWD/site/bin
setsid bash site/start.sh > "${TMPDIR:-/tmp}/cylatia-site.log" 2>&1 &
SITE=$!
trap 'kill -- -$SITE 2>/dev/null' EXIT
dotnet test tests/CylaTiaWebIIS.Tests --no-build
