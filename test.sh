#!/usr/bin/env bash
# Builds everything and runs the tests.
set -e
root=$(cd "$(dirname "$0")" && pwd)
"$root/build.sh"
dotnet test "$root/tests/SiteTests.vbproj" -nologo
