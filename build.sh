#!/usr/bin/env bash
# Builds the three parts, the stand-ins under stubs/ and the tests into out/, then runs the tests.
set -euo pipefail
cd "$(dirname "$0")"
export MONO_IOMAP=all
dotnet build tests/Tests.vbproj -nologo -v q
bash stubs/kernel32/build.sh out
bash stubs/kernel32/build.sh out/tests
# Each test class runs in a process of its own: the program's classes keep process-wide state
# (Form1's default instance, RadioState, the INI path).
failed=0
for c in $(sed -n 's/^Public Class \([A-Za-z0-9_]*Tests\)$/\1/p' tests/*.vb); do
  xvfb-run -a mono ~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe out/tests/Tests.dll \
    -noshadow -class "Tests.$c" || failed=1
done
exit $failed
