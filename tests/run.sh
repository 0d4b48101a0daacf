#!/usr/bin/env bash
# Builds and runs all tests, each test class in a process of its own: the program keeps its
# state in module globals (read once a session), so each class gets a fresh program lifetime.
# Needs a display (DISPLAY) and Mono.
set -u
cd "$(dirname "$0")/.."
dotnet build tests/Tests.vbproj -v q -nologo || exit 1
runner=~/.nuget/packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe
export MONO_IOMAP=all
status=0 passed=0 failed=0
for class in $(grep -ho "^Public Class [A-Za-z]*Tests\b" tests/*.vb | cut -d' ' -f3); do
  rm -f "tests/bin/$class.xml"
  mono "$runner" tests/bin/Debug/net48/Tests.dll -noappdomain -parallel none -class "$class" -xml "tests/bin/$class.xml" || status=1
  counts=$(grep -o '<assembly [^>]*' "tests/bin/$class.xml" 2>/dev/null)
  p=$(sed -n 's/.* passed="\([0-9]*\)".*/\1/p' <<<"$counts")
  f=$(sed -n 's/.* failed="\([0-9]*\)".*/\1/p' <<<"$counts")
  passed=$((passed + ${p:-0})) failed=$((failed + ${f:-1}))
done
echo "$passed passed, $failed failed"
exit $status
